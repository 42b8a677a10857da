''' <summary>
''' A prepaid card as InsertPrepaidCardInfo loads it from PrepaidCardInfo.
''' </summary>
Public Class Data_PrepaidCardInfo
    Public iCardID As Integer
    Public iCardProductLevelID As Integer
    Public szCardNo As String
    Public szCardUDID As String
    Public iCardStatus As Integer
    Public fCurrentAmount As Decimal
    Public fDepositAmount As Decimal
    Public iMemberID As Integer
    Public dExpireDate As Date
End Class

'PrepaidCardInfo.CardStatus
Public Enum ePrepaidCardStatus
    Empty = 1
    InUsed = 2
End Enum

'PrepaidCardHistory.PrepaidType
Public Enum ePrepaidHistoryType
    CardTopup = 1
    CardReturnAmount = 2
    CardWriteOff = 3
End Enum
