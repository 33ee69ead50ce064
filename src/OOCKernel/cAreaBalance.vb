' Holds one summed area together with the key it belongs to, and gives both in database-ready
' form. cOOCTheme.AreaBalance creates one per distinct object key and adds polygon areas into
' AreaSum.
Namespace OOCKernel
Public Class cAreaBalance
#Region "Membervariables"
    Private pAreaSum As Double
    Private pOoCKey As String
#End Region

    Public Property OoCKey() As String
        Get
            Return pOoCKey
        End Get
        Set(Value As String)
            pOoCKey = Value
        End Set
    End Property
    Public Property AreaSum() As Double
        Get
            Return pAreaSum
        End Get
        Set(Value As Double)
            pAreaSum = Value
        End Set
    End Property
    Public ReadOnly Property AreaSumDB() As String

        Get
            ' Double.ToString follows the current culture, so replacing commas gives a dot decimal
            ' separator; under a comma culture 12,5 becomes "12.5".
            Return Replace(pAreaSum.ToString, ",", ".")

        End Get
    End Property
    Public ReadOnly Property OoCKeyDB() As String
        Get
            ' Removes the key prefix, so "TORTERIOKey_7" gives "7".
            Return Replace(pOoCKey, "TORTERIOKey_", "")
        End Get
    End Property
End Class
End Namespace
