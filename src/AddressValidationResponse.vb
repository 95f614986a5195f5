' Carries the outcome of one address validation transaction back to the caller: success and error
' state, warning text, whether the address needs correcting, the matching details, and the raw
' request and response XML. Code within the assembly sets the Friend fields, and callers see them
' only through read-only properties, which the AutoDual interface also exposes to COM clients.
Imports System.Runtime.InteropServices


<ClassInterface(ClassInterfaceType.AutoDual)> Public Class AddressValidationResponse

#Region "Data Members"

    Friend ADV_TransactionErrorMessage As String = ""
    ''' <summary>
    ''' Starts False, so a response that is never filled in reads as a failed transaction.
    ''' </summary>
    Friend ADV_TransactionSuccessful As Boolean = False
    Friend ADV_NeedsCorrectingFlag As Boolean = False
    ''' <summary>
    ''' Starts as an empty array, not Nothing, so callers can loop over ValidationDetails when there
    ''' are no results.
    ''' </summary>
    Friend ADV_ValidationDetails() As AddressValidationDetail = New AddressValidationDetail() {}
    Friend ADV_TransactionErrorCode As String = ""
    Friend ADV_TransactionWarningMessage As String = ""
    Friend ADV_RequestXML As String = ""
    Friend ADV_ResponseXML As String = ""

#Region " Public Data Members "

#Region " ANSI Data Members "

#End Region

#Region " Unicode Data Members "

    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return ADV_ResponseXML
        End Get
    End Property

    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return ADV_RequestXML
        End Get
    End Property

    Public ReadOnly Property TransactionWarningMessage() As String
        Get
            Return ADV_TransactionWarningMessage
        End Get
    End Property

    Public ReadOnly Property TransactionErrorCode() As String
        Get
            Return ADV_TransactionErrorCode
        End Get
    End Property

    Public ReadOnly Property ValidationDetails() As AddressValidationDetail()
        Get
            Return ADV_ValidationDetails
        End Get
    End Property

    Public ReadOnly Property AddressNeedsCorrectingFlag() As Boolean
        Get
            Return ADV_NeedsCorrectingFlag
        End Get
    End Property

    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return ADV_TransactionSuccessful
        End Get
    End Property

    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return ADV_TransactionErrorMessage
        End Get
    End Property

#End Region

#End Region

#End Region

End Class
