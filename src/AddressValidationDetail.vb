' Read-only result record for one city, state and postal code range match, with a confidence
' score. Code within the assembly fills the Friend fields, and outside or COM callers read them
' through the properties.
Imports System.Runtime.InteropServices


<ClassInterface(ClassInterfaceType.AutoDual)> Public Class AddressValidationDetail

    Friend ADV_City As String = ""
    Friend ADV_State As String = ""
    Friend ADV_PostalCodeLow As String = ""
    Friend ADV_PostalCodeHigh As String = ""
    ''' <summary>
    ''' Stored as Decimal but returned by Confidence as Double through a widening conversion, and
    ''' stays 0 until set.
    ''' </summary>
    Friend ADV_Confidence As Decimal = 0

#Region " Public Data Members "

#Region " ANSI Data Members "

#End Region

#Region " Unicode Data Members "

    Public ReadOnly Property City() As String
        Get
            Return ADV_City
        End Get
    End Property

    Public ReadOnly Property State() As String
        Get
            Return ADV_State
        End Get
    End Property

    Public ReadOnly Property PostalCodeRangeLow() As String
        Get
            Return ADV_PostalCodeLow
        End Get
    End Property

    Public ReadOnly Property PostalCodeRangeHigh() As String
        Get
            Return ADV_PostalCodeHigh
        End Get
    End Property

    Public ReadOnly Property Confidence() As Double
        Get
            Return ADV_Confidence
        End Get
    End Property

#End Region

#End Region

End Class
