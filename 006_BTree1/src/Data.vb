''' <summary>
''' An element of a Table; Compare says whether this element is below (negative), equal to (zero)
''' or above (positive) d.
''' </summary>
Public MustInherit Class Data
    Public MustOverride Function Compare(ByRef d As Data) As Short

    Public Overridable Sub Apply(Optional ByRef handle As Object = Nothing)
    End Sub
End Class
