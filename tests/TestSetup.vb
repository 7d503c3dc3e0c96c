' The program keeps its state in shared fields (gFrmMain, hs, HSPI.gInterfaceSettings, the INI cache)
' and Mono's Windows Forms is not made for forms built on several threads at once: run tests one by one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
