Namespace OOCKernel
    ''' <summary>
    ''' Holds a name and a value; a null value is stored as an empty string, both in the constructor
    ''' and in the Value setter.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOAttribute
        Private pAttName As String = ""
        Private pAttValue As Object = Nothing

        'WPF-Helpers: Value-Setter, das bei eingehendem NULL-Wert einen EMPTY-STRING setzt
        Public Sub New(ByVal AttName As String, ByVal AttValue As Object)
            On Error Resume Next
            pAttName = AttName
            If AttValue Is Nothing Then
                pAttValue = ""
            Else
                pAttValue = AttValue
            End If
            On Error GoTo 0
        End Sub

        Public ReadOnly Property Key() As String
            Get
                ' The key is the name with the fixed prefix "TORTERIOKey_".
                Return "TORTERIOKey_" & pAttName
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return pAttName
            End Get
        End Property

        Public Property Value() As Object
            Get
                Return pAttValue
            End Get
            Set(ByVal value As Object)
                If value Is Nothing Then
                    pAttValue = ""
                Else
                    pAttValue = value
                End If
            End Set
        End Property

        Public ReadOnly Property PairString(ByVal Separator As String) As String
            Get
                ' Value becomes text through string concatenation, so Name "A", separator "=" and
                ' value 5 give "A=5".
                Return Name & Separator & Value
            End Get
        End Property
    End Class
End Namespace
