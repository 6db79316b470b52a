' Holds phone entries for a combo box, with labels from the option list "10.O.Phone" and numbers
' from a ';'-separated text. Load fills a BTree2 table ordered by entry id and the item list;
' Unload joins the numbers back into one text. Typing stores the edited number in the current
' entry. The read flag stops the list from being rebuilt.
Imports CText

Public Class Phone
    Inherits ECB

    Private phoneTab As BTree2.Table
    Private read As Boolean

    Private Class phoneEle
        Inherits BTree2.Data
        Public id As Short
        Public text As String
        Public phone As String

        ''' <summary>
        ''' Entries compare by id alone. The table therefore reads in option order, and Find with
        ''' "=" locates an entry by the id set on fpe.
        ''' </summary>
        Public Overrides Function Compare(ByRef d As BTree2.Data) As Short
            If id < CType(d, phoneEle).id Then Return -1
            If id > CType(d, phoneEle).id Then Return 1

            Return 0
        End Function
    End Class

    ''' <summary>
    ''' pe is the entry last read or found. KeyUp writes the typed number into it, so after a
    ''' selection it is the selected entry.
    ''' </summary>
    Private pe As phoneEle
    Private fpe As phoneEle
    Private c As BTree2.Cursor

    Public Sub New()
        phoneTab = New BTree2.Table
        fpe = New phoneEle
    End Sub

    Protected Overrides Sub RefreshItem(ByVal index As Integer)
    End Sub

    Protected Overrides Sub SetItemsCore(ByVal items As System.Collections.IList)
    End Sub

    Public Sub Load(ByRef utext As CText.CText, ByVal phone As Object, Optional ByVal read As Boolean = False)
        Dim i As Int16
        Dim l As Int32
        Dim phoneList As System.Collections.ArrayList
        Dim phoneText As String


        ' A new load starts from empty entries, so no number of the last load stays.
        phoneTab.Dispose()
        i = 0
        For Each msg As CText.CText.sOption In CText.CText.GetOption("10.O.Phone")
            pe = New phoneEle
            pe.id = i
            pe.text = msg.text
            pe.phone = ""
            phoneTab.Add(pe)
            i = i + 1
        Next msg


        phoneList = New System.Collections.ArrayList

        If IsDBNull(phone) = True Then
            phoneText = ""
        Else
            phoneText = phone
        End If

        Call Line2ItemAL(phoneList, phoneText, ";")

        ' Item l of the list goes to the entry with id l; items beyond the number of options find
        ' no entry and are dropped.
        For l = 0 To (phoneList.Count - 1)
            fpe.id = l
            pe = CType(phoneTab.Find(fpe, "="), phoneEle)

            If Not pe Is Nothing Then
                pe.phone = phoneList(l)
            End If
        Next l

        Call phoneList.Clear()

        ' read is cleared for this call so the items are filled even in read mode, then set to the
        ' caller's value.
        Me.read = False
        Call Telefon_DropDown(Nothing, Nothing)

        Me.read = read
        If read Then CType(Me, ComboBox).SelectedIndex = -1
    End Sub

    Public Sub Unload(ByRef phone As Object)
        Dim s As String

        s = ""

        phoneTab.Open(True, c)
        While Not c.EOF
            phoneTab.Read(c, pe)
            s = s & Trim(pe.phone) & ";"
        End While

        ' Only trailing separators are cut: entries "", "456", "" give ";456;;" and then ";456".
        While Len(s) <> 0 AndAlso RSTR(s, 1) = ";"
            s = LSTR(s, Len(s) - 1)
        End While

        If Not EntryEqual(s, phone, Nothing) Then
            phone = s
        End If
    End Sub


    Private Sub Telefon_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DropDown

        If read Then Exit Sub

        Me.Items.Clear()

        ' Items are added in id order with ids 0, 1, 2 and so on, so an item's index equals its
        ' entry id, as SelectedIndexChanged assumes.
        phoneTab.Open(True, c)
        While Not c.EOF
            phoneTab.Read(c, pe)
            Me.Items.Add(pe.text & " " & pe.phone)
        End While

        CType(Me, ComboBox).SelectedIndex = -1
    End Sub

    Private Sub Telefon_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged

        If read Then Me.DroppedDown = True : Exit Sub
        ' Nothing picked: the text and the entry last set stay.
        If Me.SelectedIndex < 0 Then Exit Sub

        fpe.id = Me.SelectedIndex
        pe = CType(phoneTab.Find(fpe, "="), phoneEle)

        Me.Text = pe.text & " " & pe.phone
    End Sub


    Private Sub Telefon_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        pe.phone = ClearPhone(pe.text, Me.Text)


        Me.CausesValidation = True
    End Sub

    ''' <summary>
    ''' Returns phone from the first character where it differs from text. For "Home" and "Home
    ''' 123", position 5 differs and " 123" comes back; Unload trims the space. If phone matches the
    ''' start of text throughout, it comes back whole.
    ''' </summary>
    Private Function ClearPhone(ByRef text As String, ByRef phone As String) As String
        Dim i As Int32

        For i = 1 To Len(phone)
            If Mid(phone, i, 1) <> Mid(text, i, 1) Then Return RSTR(phone, (Len(phone) - i + 1))
        Next

        Return phone
    End Function


End Class
