Namespace Global.FrontUtil

    ''' <summary>
    ''' What the till hands to every call: its database helper and an open connection.
    ''' </summary>
    Public Class ClassGlobalVariable
        Public POSDBUtil As POSMySQL.POSControl.CDBUtil
        Public POSConn As MySqlConnection
    End Class

    ''' <summary>
    ''' The till's global state, set by the caller: sale date, session and computer.
    ''' </summary>
    Public Module clsUtilData
        Public POSCurrentDate As Date
        Public POSCurrentSessionID As Integer
        Public POSComputerID As Integer
    End Module

End Namespace
