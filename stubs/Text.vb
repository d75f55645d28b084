' Stands in for the Small Basic library's Text and Math: text functions with 1-based positions.
Namespace Microsoft.SmallBasic.Library

    Public NotInheritable Class Text

        Public Shared Function GetLength(text As Primitive) As Primitive
            Return text.ToString().Length
        End Function

        ' Gives "" where start is past the end or length is 0 or less.
        Public Shared Function GetSubText(text As Primitive, start As Primitive, length As Primitive) As Primitive
            Dim whole As String = text.ToString()
            Dim first As Integer = start, count As Integer = length
            If first < 1 OrElse first > whole.Length OrElse count < 1 Then Return ""
            Return whole.Substring(first - 1, System.Math.Min(count, whole.Length - first + 1))
        End Function

        Public Shared Function GetSubTextToEnd(text As Primitive, start As Primitive) As Primitive
            Return GetSubText(text, start, text.ToString().Length)
        End Function

        ' 0 where subText is absent.
        Public Shared Function GetIndexOf(text As Primitive, subText As Primitive) As Primitive
            Return text.ToString().IndexOf(subText.ToString(), StringComparison.Ordinal) + 1
        End Function

        Public Shared Function GetCharacterCode(character As Primitive) As Primitive
            Dim chars As String = character.ToString()
            Return If(chars.Length = 0, 0, AscW(chars(0)))
        End Function

        Public Shared Function Append(text1 As Primitive, text2 As Primitive) As Primitive
            Return text1.ToString() & text2.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Math in this stub has only Floor, unlike Small Basic's Math, which also offers Ceiling,
    ''' Round, Abs, Max, Min and more.
    ''' </summary>
    Public NotInheritable Class Math

        Public Shared Function Floor(number As Primitive) As Primitive
            Return System.Math.Floor(number.Number)
        End Function

    End Class

End Namespace
