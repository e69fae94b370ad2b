Module Costanti
    Public Const LOGFileName As String = "VegetationRegen.log"
    Public Const LOGmemoExecHS As String = "MemoExecHS.log"
    Public Const LOGmemoExecSupervised As String = "MemoExecSupervised.log"
    ' The environment database, made by the build next to the program from EnvSettings.sql.
    Public Const EnvDBName As String = "EnvSettings.mdb"
    Public Const TableMemoExec As String = "FireTool_TimeExec"
    Public Const TableLegendCorine As String = "Legend_Corine"
    ' The temporary Access database under PathEnvSet and the copies made in it.
    Public Const Temp_Join_MDBburntAreaCorine As String = "Temp_Join_BurntAreaCorine.mdb"
    Public Const Temp_BurntAreas_History As String = "BurntAreas_History"
    Public Const Temp_Stats_CORINE_NAT2K_History As String = "Stats_CORINE_NAT2K_History"
    Public Const AccessDBProvider As String = "Microsoft.Jet.OLEDB.4.0"
End Module
