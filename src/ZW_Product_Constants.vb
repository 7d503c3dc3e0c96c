''' <summary>
''' Declares Friend integer constants naming product types and product IDs for several device
''' makers. Most values are written in hex, but the LSCONTROL entries are decimal, so
''' LSCONTROL_ID_861 is 861 (&amp;H35D) and not &amp;H861. Some IDs repeat: HAWKING_PROD_ID_MOTION
''' and HAWKING_PROD_ID_DOOR_WINDOW are both 1. Such IDs only tell products apart together with
''' their product type.
''' </summary>
Friend Module ZW_Product_Constants
    'Hawking Devices
    Friend Const HAWKING_PROD_TYPE_MOTION As Integer = &H101
    Friend Const HAWKING_PROD_ID_MOTION As Integer = &H1
    Friend Const HAWKING_PROD_TYPE_DOOR_WINDOW As Integer = &H202
    Friend Const HAWKING_PROD_ID_DOOR_WINDOW As Integer = &H1

    Friend Const COOPER_PROD_TYPE_BATTERY_REMOTE_DIMMER As Integer = &H5342

    Friend Const LSCONTROL_TYPE_861_Temp As Integer = 2
    Friend Const LSCONTROL_TYPE_861_Humidity As Integer = 4
    Friend Const LSCONTROL_TYPE_861_VariDial As Integer = 5
    Friend Const LSCONTROL_ID_861 As Integer = 861


    'Z-Wave Scene Devices
    Friend Const ACT_PROD_TYPE_ZDW As Integer = &H4457
    Friend Const ACT_PROD_ID_120 As Integer = &H3230
    Friend Const ACT_PROD_ID_103 As Integer = &H3033
    Friend Const ACT_PROD_TYPE_ZDP As Integer = &H4450
    Friend Const ACT_PROD_TYPE_ZRW As Integer = &H5257
    Friend Const ACT_PROD_ID_153 As Integer = &H3533
    Friend Const ACT_PROD_TYPE_ZRP As Integer = &H5250
    Friend Const ACT_PROD_ID_000_100 As Integer = &H3030
    Friend Const ACT_PROD_TYPE_ZIR As Integer = &H4952
    Friend Const ACT_PROD_TYPE_ZTW As Integer = &H5457
    Friend Const ACT_PROD_TYPE_ZRF As Integer = &H5246
    Friend Const ACT_PROD_ID_113 As Integer = &H3133
    Friend Const ACT_PROD_TYPE_ZDM As Integer = &H444D
    Friend Const ACT_PROD_ID_106 As Integer = &H3036
    Friend Const ACT_PROD_TYPE_ZRR150 As Integer = &H5252

    'INTERMATIC DEVICE
    Friend Const INTERMATIC_PROD_TYPE_DIMMER As Integer = 6
    Friend Const INTERMATIC_PROD_ID_DIMMER As Integer = 3
End Module
