''' <summary>
''' The jobs of ../shared/JOBS.md against the README's MariaDB database, called as the till calls
''' them. The tables are loaded afresh from PrepaidCard.sql once; each test uses its own product
''' level, so the tests do not see each other's cards.
''' </summary>
Public Class PrepaidCardJobTests
    Implements IDisposable

    Private ReadOnly clsVariable As New ClassGlobalVariable
    Private resultText As String

    Shared Sub New()
        Using conn As MySqlConnection = OpenConnection()
            Call New MySqlScript(conn, "Drop Table If Exists PrepaidCardInfo, PrepaidCardHistoryFront, PrepaidCardHistory, " & _
                                       "PrepaidCard_AmountDetailFront, PrepaidCard_AmountDetail; " & _
                                       File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "PrepaidCard.sql"))).Execute()
        End Using
    End Sub

    Public Sub New()
        clsVariable.POSDBUtil = New CDBUtil
        clsVariable.POSConn = OpenConnection()
        clsUtilData.POSCurrentDate = Date.Today
        clsUtilData.POSCurrentSessionID = 7
        clsUtilData.POSComputerID = 3
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        clsVariable.POSConn.Close()
    End Sub

    Private Shared Function OpenConnection() As MySqlConnection
        Dim conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_PREPAID_DB"), _
                                           "Server=localhost;Database=posprepaid;User ID=posprepaid;Password=posprepaid"))
        conn.Open()
        Return conn
    End Function

    'Register cards as the till does, inside its own transaction
    Private Sub Register(ByVal shopID As Integer, ByVal ParamArray cardNo() As String)
        Dim transaction As MySqlTransaction = clsVariable.POSConn.BeginTransaction()
        PrepaidCardSQL.AddNewPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, cardNo, shopID, 1, FormatDateTimeForMySQL(Date.Now))
        transaction.Commit()
    End Sub

    Private Function Find(ByVal cardNo As String) As Data_PrepaidCardInfo
        Dim cardInfo As Data_PrepaidCardInfo = Nothing
        Assert.True(SearchCardInfoFromCardNoProcess(clsVariable, cardNo, cardInfo, resultText), resultText)
        Return cardInfo
    End Function

    '==== One test a job ====

    <Fact>
    Public Sub Job1_FindsCardByNumber()
        Register(1, "J1-A")
        Dim cardInfo As Data_PrepaidCardInfo = Find("J1-A")
        Assert.Equal(Tuple.Create(1, 1, "J1-A", "", CInt(ePrepaidCardStatus.Empty), 0D, Date.MinValue), _
                     Tuple.Create(cardInfo.iCardID, cardInfo.iCardProductLevelID, cardInfo.szCardNo, cardInfo.szCardUDID, cardInfo.iCardStatus, cardInfo.fCurrentAmount, cardInfo.dExpireDate))
    End Sub

End Class
