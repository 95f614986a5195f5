Imports System.Runtime.InteropServices


<ClassInterface(ClassInterfaceType.AutoDual)> Public Class AddressValidationRecord

    Private mstrState As String = ""
    Private mstrCity As String = ""
    Private mstrPostalCode As String = ""

    ''' <summary>
    ''' The stored fields keep the caller's text, and the request encodes copies of them. Checks
    ''' run in the order city, state, postal code, and only the first failure is reported.
    ''' </summary>
    Friend Function ValidateAddressRecord(ByRef strErrorMessage As String) As Boolean

        ' Begin field checking

        ' Postal code must start with a 5 digit zip code
        If mstrCity = "" Then
            strErrorMessage = "INVALID CITY"
            Return False
        End If
        If mstrState = "" Then
            strErrorMessage = "INVALID STATE"
            Return False
        End If
        If mstrPostalCode = "" OrElse Not ServiceHelpers.MatchesPostalCode5Format(mstrPostalCode) Then
            strErrorMessage = "INVALID POSTAL CODE"
            Return False
        Else
            ' Keeps only the leading five digits, so "12345-6789" becomes "12345".
            mstrPostalCode = ServiceHelpers.ExtractFiveDigitZip(mstrPostalCode)
        End If

        Return True

    End Function


#Region " Public Data Members "

#Region " ANSI Data Members "

#End Region

#Region " Unicode Data Members "

    Public Property City() As String
        Get
            Return mstrCity
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored and the previous value is kept, so these fields never hold
            ' Nothing.
            If Not IsNothing(Value) Then
                mstrCity = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property State() As String
        Get
            Return mstrState
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mstrState = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            Return mstrPostalCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                mstrPostalCode = Value.Trim.ToUpper
            End If
        End Set
    End Property

#End Region

#End Region

End Class
