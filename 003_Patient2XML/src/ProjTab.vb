''' <summary>
''' Records a project's files and their nested elements as a tree: NewFile adds a file entry to
''' tFile and makes it the only item of tLevel, BeginElement adds a child under tLevel's first item
''' and pushes it to the front, and EndElement pops it off again. BeginElement and Add2Element
''' therefore need a prior NewFile.
''' </summary>
Public Class ProjTab
    Public Class cExtract
        Inherits BTree2.Data
        Public name As String
        Public type As String
        Public line As String
        Public tElement As New BTree2.Table
        Public Overrides Function Compare(ByRef d As BTree2.Data) As Short
            ' Ordering ignores letter case, so names differing only in case compare equal.
            Return String.Compare(UCase(Me.name), UCase(CType(d, ProjTab.cExtract).name))
        End Function
        Public Sub New()
        End Sub
    End Class
    Public project As String
    Public tFile As New BTree2.Table
    Public tLevel As New ArrayList
    Sub NewFile(name As String, vb As String)
        Dim data As New ProjTab.cExtract
        data.name = name
        data.type = "File"
        data.line = vb
        tFile.Add(data)
        tLevel.Clear()
        tLevel.Add(data)
    End Sub
    Sub BeginElement(name As String, type As String, line As String)
        Dim data As New ProjTab.cExtract
        data.name = name
        data.type = type
        data.line = line
        CType(tLevel.Item(0), ProjTab.cExtract).tElement.Add(data)
        tLevel.Insert(0, data)
    End Sub
    Sub EndElement()
        tLevel.RemoveAt(0)
    End Sub
    Sub Add2Element(s As String)
        CType(tLevel(0), ProjTab.cExtract).name &= " [" & s.Trim & "]"
    End Sub
    Sub New(project As String)
        Me.project = project
        tFile.Dispose()
        tLevel.Clear()
    End Sub
End Class
