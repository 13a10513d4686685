' Stand-in for SAP Business One's DI API (the COM library SAPbobsCOM), which is Windows only and can't be had here.
' It holds just the types and members that InterfaseEvoSap uses. Its licence server always refuses:
' Connect returns a non-zero code, and no setting, test or class makes it grant a licence.

Public Enum BoObjectTypes
    oJournalEntries = 30
    oVendorPayments = 46
End Enum

Public Enum BoSuppLangs
    ln_English = 3
End Enum

Public Enum BoRcptTypes
    rAccount = 1
End Enum

Public Enum BoPaymentsObjectType
    bopot_OutgoingPayments = 46
End Enum

Public Class Company
    Public Const LicenseRefused As Integer = -8000

    Public Server, CompanyDB, DbUserName, DbPassword, UserName, Password, LicenseServer As String
    Public DbServerType As Integer
    Public language As BoSuppLangs
    Private LastErrorCode As Integer
    Private LastErrorDescription As String = ""

    Public Function Connect() As Integer
        LastErrorCode = LicenseRefused
        LastErrorDescription = "The license server " & LicenseServer & " refused the license"
        Return LastErrorCode
    End Function

    Public Function GetBusinessObject(ByVal ObjectType As BoObjectTypes) As Object
        If ObjectType = BoObjectTypes.oVendorPayments Then Return New Payments
        Return New JournalEntries
    End Function

    Public Function GetLastErrorCode() As Integer
        Return LastErrorCode
    End Function

    Public Function GetLastErrorDescription() As String
        Return LastErrorDescription
    End Function
End Class

' No company is ever connected here, so Add never adds a document and returns a non-zero code.
Public Class JournalEntries
    Public DueDate, ReferenceDate, StornoDate, TaxDate, VatDate As Date
    Public Indicator, Memo, ProjectCode, Reference, Reference2, TransactionCode As String
    Public Series As Integer
    Public StampTax, UseAutoStorno As Integer
    Public Lines As New JournalEntries_Lines

    Public Function Add() As Integer
        Return -1
    End Function
End Class

Public Class JournalEntries_Lines
    Public AccountCode, ShortName, ContraAccount, CostingCode, CostingCode2, CostingCode3, CostingCode4, CostingCode5 As String
    Public FCCurrency, LineMemo, ProjectCode, Reference1, Reference2, TaxGroup As String
    Public BaseSum, Credit, Debit, SystemBaseAmount As Double
    Public TaxDate, VatDate As Date
    Public VatLine As Integer

    Public Sub Add()
    End Sub
End Class

Public Class Payments
    Public AccountPayments As New Payments_AccountPayments
    Public Checks As New Payments_Checks
    Public CardName, DocCurrency, LocalCurrency, Reference2, JournalRemarks As String
    Public DocType, DocTypte As BoRcptTypes
    Public DocObjectCode As BoPaymentsObjectType
    Public DocDate, TaxDate As Date
    Public Series As Integer

    Public Function Add() As Integer
        Return -1
    End Function
End Class

Public Class Payments_AccountPayments
    Public AccountCode, AccountName, Decription As String
    Public SumPaid As Double

    Public Sub Add()
    End Sub
End Class

Public Class Payments_Checks
    Public CheckAccount, AccounttNum, BankCode, CountryCode As String
    Public CheckSum As Double
    Public DueDate As Date

    Public Sub Add()
    End Sub
End Class
