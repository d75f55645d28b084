' Stands in for the Small Basic library's Primitive: a value kept as text, read as a number where
' the text is one, and holding values by index for the program's arrays.
Namespace Microsoft.SmallBasic.Library

    Public Structure Primitive

        Private ReadOnly held As String
        Private items As Dictionary(Of String, Primitive)

        Public Sub New(text As String)
            held = text
        End Sub

        Default Public Property Item(index As Primitive) As Primitive
            Get
                Dim found As Primitive = Nothing
                If items IsNot Nothing AndAlso items.TryGetValue(index, found) Then Return found
                Return New Primitive("")
            End Get
            Set(value As Primitive)
                If items Is Nothing Then items = New Dictionary(Of String, Primitive)
                items(index) = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return If(held, "")
        End Function

        ''' <summary>
        ''' Numbers are read here as Double, whereas Small Basic's own Primitive works in Decimal,
        ''' so sums and quotients with fractions can differ from Small Basic's in their last digits.
        ''' </summary>
        Private Function IsNumber(ByRef number As Double) As Boolean
            Return Double.TryParse(held, NumberStyles.Float, CultureInfo.InvariantCulture, number)
        End Function

        ' Text that is not a number counts as 0.
        Friend ReadOnly Property Number As Double
            Get
                Dim value As Double
                IsNumber(value)
                Return value
            End Get
        End Property

        Private Shared Function BothNumbers(a As Primitive, b As Primitive, ByRef x As Double, ByRef y As Double) As Boolean
            Return a.IsNumber(x) And b.IsNumber(y)
        End Function

        Public Shared Widening Operator CType(text As String) As Primitive
            Return New Primitive(text)
        End Operator

        Public Shared Widening Operator CType(number As Integer) As Primitive
            Return New Primitive(number.ToString(CultureInfo.InvariantCulture))
        End Operator

        Public Shared Widening Operator CType(number As Double) As Primitive
            Return New Primitive(number.ToString(CultureInfo.InvariantCulture))
        End Operator

        Public Shared Narrowing Operator CType(value As Primitive) As String
            Return value.ToString()
        End Operator

        Public Shared Narrowing Operator CType(value As Primitive) As Integer
            Return CInt(value.Number)
        End Operator

        ' Adds numbers; joins the texts where either side is not a number.
        Public Shared Operator +(a As Primitive, b As Primitive) As Primitive
            Dim x, y As Double
            If BothNumbers(a, b, x, y) Then Return x + y
            Return a.ToString() & b.ToString()
        End Operator

        Public Shared Operator -(a As Primitive, b As Primitive) As Primitive
            Return a.Number - b.Number
        End Operator

        Public Shared Operator *(a As Primitive, b As Primitive) As Primitive
            Return a.Number * b.Number
        End Operator

        Public Shared Operator /(a As Primitive, b As Primitive) As Primitive
            Return a.Number / b.Number
        End Operator

        ' Compares as numbers where both sides are numbers, else as text.
        Private Shared Function Compare(a As Primitive, b As Primitive) As Integer
            Dim x, y As Double
            If BothNumbers(a, b, x, y) Then Return x.CompareTo(y)
            Return String.CompareOrdinal(a.ToString(), b.ToString())
        End Function

        Public Shared Operator =(a As Primitive, b As Primitive) As Boolean
            Return Compare(a, b) = 0
        End Operator

        Public Shared Operator <>(a As Primitive, b As Primitive) As Boolean
            Return Compare(a, b) <> 0
        End Operator

        Public Shared Operator >(a As Primitive, b As Primitive) As Boolean
            Return Compare(a, b) > 0
        End Operator

        Public Shared Operator <(a As Primitive, b As Primitive) As Boolean
            Return Compare(a, b) < 0
        End Operator

    End Structure

End Namespace
