''' <summary>
''' Holds the carrier account credentials. The setters trim each value and ignore Nothing, so the
''' fields are never Nothing and start as "".
''' </summary>
Friend Class UpsLicense
    Private mvarUPSUserID As String = ""
    Private mvarUPSAccessLicenseNumber As String = ""
    Private mvarUPSPassword As String = ""

    ''' <summary>
    ''' Checks the fields in this order: user ID, access license number, password. Only the first
    ''' empty one is reported, and the method returns False without checking the rest.
    ''' </summary>
    Friend Function Validate(ByRef TransactionErrorMessage As String) As Boolean
        'Validate all the fields
        'Validate UPSUserID
        If mvarUPSUserID = "" Then
            ' When the caller passes a TransactionContext property ByRef, VB writes this text back
            ' through that property's setter after the call.
            TransactionErrorMessage = "INVALID UPS USER ID IN LICENSE OBJECT"
            Return False
        End If
        'Validate UPSAccessLicenseNumber
        If mvarUPSAccessLicenseNumber = "" Then
            TransactionErrorMessage = "INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT"
            Return False
        End If
        'Validate UPSPassword
        If mvarUPSPassword = "" Then
            TransactionErrorMessage = "INVALID UPS PASSWORD IN LICENSE OBJECT"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Set or Get the UPS Password
    ''' </summary>
    ''' <value>String containing the UPS Password for the specific access key</value>
    ''' <returns>UPS Password</returns>
    ''' <remarks></remarks>
    Public Property UPSPassword() As String
        Get
            Return mvarUPSPassword
        End Get

        Set(ByVal Value As String)
            ' A Nothing value leaves the stored password unchanged. It does not clear it.
            If Not IsNothing(Value) Then
                mvarUPSPassword = Value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the UPS Access License Number
    ''' </summary>
    ''' <value>String containing the UPS Access License Number for all UPS interfaces</value>
    ''' <returns>UPS Access License Number </returns>
    ''' <remarks></remarks>
    Public Property UPSAccessLicenseNumber() As String
        Get
            Return mvarUPSAccessLicenseNumber
        End Get

        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mvarUPSAccessLicenseNumber = Value.Trim()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the UPS User Id
    ''' </summary>
    ''' <value>String containing the UPS User Id for the specific access key</value>
    ''' <returns>UPS User ID</returns>
    ''' <remarks></remarks>
    Public Property UPSUserID() As String
        Get
            Return mvarUPSUserID
        End Get

        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mvarUPSUserID = Value.Trim()
            End If
        End Set
    End Property


End Class
