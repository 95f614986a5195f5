Imports System.Text

''' <summary>
''' State for one validation call: the request text, the parsed reply and the error details. A new
''' context is created for each call.
''' </summary>
Friend Class TransactionContext

    ' Define the private class level variables here
    Private mvarRequestXml As StringBuilder
    Private mvarIsError As Boolean
    Private mvarXMLResponse As Xml.XmlDocument
    Private mvarTransactionErrorMessage As String
    Private mvarTransactionErrorCode As String

    Sub New()
        ' Initialize the varibles to their default values here
        mvarIsError = False
        mvarRequestXml = New StringBuilder()
        mvarIsError = False
        ' Starts as an empty document, so OuterXml gives "" on the error path before any reply
        ' arrives.
        mvarXMLResponse = New Xml.XmlDocument
        mvarTransactionErrorMessage = ""
        mvarTransactionErrorCode = ""
    End Sub

    ''' <summary>
    ''' RequestXml contains the XML Request Message that is currently being constructed
    ''' </summary>
    ''' <value>StringBuilder into which the XML Request Message needs to be appended</value>
    ''' <returns>StringBuilder containing the XML Request that is currently being constructed</returns>
    ''' <remarks></remarks>
    Public Property RequestXml() As StringBuilder
        Get
            Return mvarRequestXml
        End Get
        Set(ByVal Value As StringBuilder)
            mvarRequestXml = Value
        End Set
    End Property

    ''' <summary>
    ''' isError is set to true if there was an error in the XML Response received from UPS.  
    ''' It can also be used to force set the value of isError to true.
    ''' </summary>
    ''' <value>Boolean to force set the value of isError</value>
    ''' <returns>Boolean indicating whether an error exists in the XML Response.</returns>
    ''' <remarks></remarks>
    Public Property IsError() As Boolean
        Get
            Return mvarIsError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                mvarIsError = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' XMLResponse contains the XML response received from UPS.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XMLResponse() As Xml.XmlDocument
        Get
            Return mvarXMLResponse
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            ' Nothing is ignored, so XMLResponse is never Nothing.
            If Not IsNothing(Value) Then
                mvarXMLResponse = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' TransactionErrorMessage contains the error string for the most recent transaction.
    ''' </summary>
    ''' <value>String to setting by force the value of TransactionErrorMessage</value>
    ''' <returns>String containing the error message for the most recent transaction</returns>
    ''' <remarks></remarks>
    Public Property TransactionErrorMessage() As String
        Get
            Return mvarTransactionErrorMessage
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Trimmed and upper-cased on every write. This includes values passed to this
                ' property ByRef.
                mvarTransactionErrorMessage = Value.Trim.ToUpper
            End If
        End Set
    End Property

    ''' <summary>
    ''' TransactionErrorCode contains the error code string for the most recent transaction.
    ''' </summary>
    ''' <value>String to setting by force the value of TransactionErrorCode</value>
    ''' <returns>String containing the error code for the most recent transaction</returns>
    ''' <remarks></remarks>
    Public Property TransactionErrorCode() As String
        Get
            Return mvarTransactionErrorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Only trimmed. Case is kept, unlike the message.
                mvarTransactionErrorCode = Value.Trim()
            End If
        End Set
    End Property

End Class
