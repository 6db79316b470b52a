''' <summary>
''' Returns a minus b, which is negative, zero or positive; 3 and 5 give -2.
''' </summary>
Public Class Class1
    Public Shared Function CompareByte(a As Byte, b As Byte) As Short
        Return CShort(a) - CShort(b)
    End Function
End Class
