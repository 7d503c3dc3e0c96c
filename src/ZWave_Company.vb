Imports System.Runtime.CompilerServices

Namespace Global.ZWave_Company

    ''' <summary>
    ''' Z-Wave manufacturer IDs and names. Only the manufacturers the program deals with are listed;
    ''' any other ID gives "Unknown".
    ''' </summary>
    Friend Module ZW_Company

        ''' <summary>
        ''' Manufacturer ID as reported by MANUFACTURER_SPECIFIC. Each member ends with its ID.
        ''' </summary>
        Friend Enum MFG
            Advanced_Control_Technologies_1 = 1
            Danfoss_2 = 2
            Intermatic_5 = 5
            HomeSeer_Technologies_12 = 12
            Cooper_Wiring_Devices_26 = 26
            Leviton_29 = 29
            Express_Controls_30 = 30
            Schlage_59 = 59
            Horstmann_89 = 89
            Everspring_96 = 96
            Jasco_Products_99 = 99
            FortrezZ_132 = 132
            AEON_Labs_134 = 134
            Ecobee_Inc_139 = 139
            Fibargroup_271 = 271
            Evolve_275 = 275
            First_Alert_312 = 312
            Eurotronic_328 = 328
            Nortek_Security_Control_335 = 335
            Dragon_Tech_388 = 388
        End Enum

        ''' <summary>
        ''' Short and long names by manufacturer ID.
        ''' </summary>
        Private ReadOnly Names As New Dictionary(Of MFG, String()) From {
            {MFG.Advanced_Control_Technologies_1, {"ACT", "Advanced Control Technologies"}},
            {MFG.Danfoss_2, {"Danfoss", "Danfoss"}},
            {MFG.Intermatic_5, {"Intermatic", "Intermatic"}},
            {MFG.HomeSeer_Technologies_12, {"HomeSeer", "HomeSeer Technologies"}},
            {MFG.Cooper_Wiring_Devices_26, {"Cooper", "Cooper Wiring Devices"}},
            {MFG.Leviton_29, {"Leviton", "Leviton"}},
            {MFG.Express_Controls_30, {"Express Controls", "Express Controls"}},
            {MFG.Schlage_59, {"Schlage", "Schlage"}},
            {MFG.Horstmann_89, {"Horstmann", "Horstmann Controls"}},
            {MFG.Everspring_96, {"Everspring", "Everspring"}},
            {MFG.Jasco_Products_99, {"Jasco", "Jasco Products"}},
            {MFG.FortrezZ_132, {"FortrezZ", "FortrezZ"}},
            {MFG.AEON_Labs_134, {"AEON Labs", "AEON Labs"}},
            {MFG.Ecobee_Inc_139, {"Ecobee", "Ecobee Inc."}},
            {MFG.Fibargroup_271, {"Fibaro", "Fibargroup"}},
            {MFG.Evolve_275, {"Evolve", "Evolve"}},
            {MFG.First_Alert_312, {"First Alert", "First Alert"}},
            {MFG.Eurotronic_328, {"Eurotronic", "Eurotronic"}},
            {MFG.Nortek_Security_Control_335, {"Nortek", "Nortek Security & Control"}},
            {MFG.Dragon_Tech_388, {"Dragon Tech", "Dragon Tech Industrial"}}}

        <Extension()>
        Friend Function ShortName(ByVal id As MFG) As String
            If Not Names.ContainsKey(id) Then Return "Unknown"
            Return Names(id)(0)
        End Function

        Friend Function NameShort(ByVal id As MFG, Optional ByVal ProdType As Integer = 0, Optional ByVal ProdID As Integer = 0) As String
            Return id.ShortName
        End Function

        Friend Function NameLong(ByVal id As MFG, ByVal ProdType As Integer, ByVal ProdID As Integer) As String
            If Not Names.ContainsKey(id) Then Return "Unknown"
            Return Names(id)(1)
        End Function

    End Module

End Namespace
