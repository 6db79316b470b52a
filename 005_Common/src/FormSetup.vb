' Localizes a Windows Forms form at run time. It looks up texts through CText.CText.GetText, using
' keys built from the form ID that Various.GetFormID returns, and writes them into the form title,
' controls, grid and list headers and menus. UserLanguage is the entry point: it walks the
' top-level controls, dispatches on the type name, and recurses through RunControls and LoadMenu.
' Every value it finds goes through SplitValue, which cuts it at '^' into display text, tooltip
' and help parts. SetDropDownWidth separately sizes a combo box drop-down to fit its widest item.
Imports System.Windows.Forms

Public Class FormSetup
    Public Shared colorForErr As Color = Color.OrangeRed
    ''' <summary>
    ''' Shared, so each new FormSetup replaces the instance that every other caller sees. The
    ''' lookups below call CText.CText.GetText as a shared method rather than through this field.
    ''' </summary>
    Private Shared utext As CText.CText

    Public Sub New(ByRef utext As CText.CText)
        FormSetup.utext = utext
    End Sub

    Public Shared Sub UserLanguage(ByRef frm As Form, ByRef tip As ToolTip)

        Dim ctrl As Control
        Dim text0, text1 As String
        Dim typeName As String

        'Set actual form ON TOP
        frm.TopMost = True
        frm.KeyPreview = True

        'ID Form
        frm.SuspendLayout()
        ' The title key is the bare form ID, unlike the "<ID>.<name>" keys used for controls. The
        ' tooltip part of the value is split off and not used.
        Dim ID As Integer = Various.GetFormID(frm.Name)
        text0 = CText.CText.GetText(CStr(ID))
        If Not text0 = "" Then
            SplitValue(CStr(ID), text0, frm.Text, text1)
        End If

        If frm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow Then
            frm.Text = " " & frm.Text
        End If

        'Loop to find each controller in the form
        For Each ctrl In frm.Controls
            typeName = ctrl.GetType.Name
            Select Case typeName
                Case "DataGridView", "DataGrid"
                    ' A legacy DataGrid has no DataGridView columns to translate.
                    If TypeOf ctrl Is DataGridView Then LoadGridViewHeader(frm, CType(ctrl, DataGridView), tip)
                Case "ListView"
                    LoadListViewHeader(frm, CType(ctrl, ListView), tip)
                Case Else
                    LoadText(ctrl, frm, tip)
                    ' Uppercasing the tag makes the TEXT=OFF test case-insensitive. The control
                    ' itself is still translated and only its children are skipped. Nested
                    ' controls go through LoadText alone, so TEXT=OFF and the grid and list column
                    ' handling apply only to top-level controls.
                    If InStr(UCase(ctrl.Tag), "TEXT=OFF", CompareMethod.Binary) = 0 Then
                        RunControls(ctrl, frm, tip)
                    End If
            End Select
        Next
        If Not IsNothing(frm.Menu) Then
            ' Only a classic MainMenu assigned to Form.Menu is translated here.
            LoadMenu(frm, frm.Menu.MenuItems)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first: each child is translated before its own children are visited.
    ''' </summary>
    Public Shared Sub RunControls(ByRef c As Control, ByRef frm As Form, ByRef tip As ToolTip)
        Dim ctrl As Control
        For Each ctrl In c.Controls
            LoadText(ctrl, frm, tip)
            RunControls(ctrl, frm, tip)
        Next
    End Sub

    Private Shared Sub LoadGridViewHeader(ByRef frm As Form, ByVal grid As DataGridView, ByRef tip As ToolTip)
        Dim icol As Integer
        Dim text0 As String
        Dim text1 As String

        For icol = 0 To grid.Columns.Count - 1
            text1 = ""
            ' Header keys are tried in this order: grid name and column name, then grid name and
            ' the 1-based column position, then the column name alone. For example, form ID 12,
            ' grid dgv and first column colName give 12.dgv.colName, then 12.dgv.1, then
            ' 12.colName.
            text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & grid.Name & "." & grid.Columns(icol).Name)
            If text0 = "" Then
                text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & grid.Name & "." & (icol + 1).ToString)
            End If

            If text0 = "" Then
                text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & grid.Columns(icol).Name)
            End If
            If Not text0 = "" Then
                SplitValue(grid.Columns(icol).HeaderText, text0, grid.Columns(icol).HeaderText, text1)
            End If
            If Not text1 = "" Then
                ' The ToolTip object only acts as a switch here. The tooltip text goes to the
                ' column's own ToolTipText.
                If Not tip Is Nothing Then
                    grid.Columns(icol).ToolTipText = text1
                End If
            End If
        Next
    End Sub

    Private Shared Sub LoadListViewHeader(ByRef frm As Form, ByRef list As ListView, ByRef tip As ToolTip)
        Dim icol As Integer
        Dim text0 As String
        Dim text1 As String

        For icol = 0 To list.Columns.Count - 1
            text1 = ""
            text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & list.Name & "." & list.Columns(icol).Name)
            If text0 = "" Then
                text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & list.Name & "." & (icol + 1).ToString)
            End If
            If text0 = "" Then
                text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & list.Columns(icol).Name)
            End If
            If Not text0 = "" Then
                ' Uses the same three-key order as the grid. The tooltip part is discarded because
                ' list columns get no tooltip.
                SplitValue(list.Columns(icol).Text, text0, list.Columns(icol).Text, text1)
            End If
        Next
    End Sub

    Private Shared Sub LoadMenu(ByRef frm As Form, ByVal items As Object)
        Dim mnu As MenuItem
        Dim text0 As String
        For Each mnu In items
            ' Menu items are keyed by their current text, not by a name. Submenus are then handled
            ' recursively with the same form ID.
            text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & mnu.Text)
            If Not text0 = "" Then
                SplitValue(mnu.Text, text0, mnu.Text, Nothing)
            End If
            LoadMenu(frm, mnu.MenuItems)
        Next
    End Sub

    Private Shared Sub LoadText(ByRef c As Control, ByRef frm As Form, ByRef tip As ToolTip)
        Dim text1 As String = ""
        Dim text0 As String
        ' The control name is tried first, then the control's current text. A control can
        ' therefore be translated either by its designer name or by its displayed text used as a
        ' key.
        text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & c.Name)
        Try
            If Not text0 = "" Then
                SplitValue(c.Name, text0, c.Text, text1)
            Else
                If Not c.Text Is Nothing Then
                    text0 = CText.CText.GetText(CStr(Various.GetFormID(frm.Name)) & "." & c.Text)
                    If Not text0 = "" Then
                        SplitValue(c.Text, text0, c.Text, text1)
                    End If
                End If
            End If
            If Not text1 = "" Then
                If Not tip Is Nothing Then
                    tip.SetToolTip(c, text1)
                End If
            End If
        Catch e As Exception
        End Try
    End Sub

    Public Shared Sub SplitValue(ByVal id As String, ByVal value As String, ByRef text As String, ByRef tip As String, Optional ByRef help As String = "")
        Dim splitter() As String
        Dim item As String
        Dim i As Integer

        If Not IsDBNull(value) Then
            ' The outputs are reset before parsing, so help stays "0" unless a help segment is
            ' found.
            text = "" : tip = "" : help = "0"
            splitter = value.Split("^"c)
            Try
                text = splitter(0)
                For Each item In splitter
                    If item.Length > 0 Then
                        If Various.RSTR(text, Len(vbCrLf)) = vbCrLf Then
                            text = Various.LSTR(text, Len(text) - Len(vbCrLf))
                        End If
                    End If
                Next

                ' Segments after the first are read in turn. One that starts with § or !, or is
                ' numeric, becomes help and ends parsing. Any other text becomes the tooltip, but
                ' only at position 1. For example, "Save^Stores the file^42" gives text Save, tip
                ' "Stores the file" and help 42. An empty segment makes Substring throw, and the
                ' Catch then returns with whatever was parsed so far.
                For i = 1 To splitter.Length - 1
                    item = splitter(i).Trim
                    Select Case item.Substring(0, 1)
                        Case "§", "!"
                            help = item
                            Return
                        Case Else
                            If IsNumeric(item) Then
                                help = item
                                Return
                            Else
                                If i = 1 Then
                                    tip = item
                                End If
                            End If
                    End Select

                Next
            Catch e As Exception
                Return
            End Try
        End If
        Return
    End Sub

    Public Shared Sub SetDropDownWidth(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs, Optional dropped As Boolean = False)
        'See: VBForums Sample: http://www.vbforums.com/showthread.php?t=160832
        Dim cbo As ECB = CType(sender, ECB)

        ' Only a disabled combo is processed, and the routine re-enables it at the end.
        If cbo.Enabled = True Then
            Return
        End If

        If cbo.Items.Count = 0 Then
            Return
        End If

        Dim i As Integer
        Dim newwidth As Integer

        Dim siz As SizeF

        ' Each item is measured by selecting it and measuring the resulting Text in the control's
        ' font. Locked is set meanwhile, and the earlier Locked value and selection are restored
        ' afterwards.
        Dim selIndex As Integer = cbo.SelectedIndex
        Dim locked As Boolean = cbo.Locked

        newwidth = 21
        cbo.Locked = True

        For i = 0 To cbo.Items.Count - 1
            cbo.SelectedIndex = i
            siz = e.Graphics.MeasureString(cbo.Text, cbo.Font)
            If siz.Width > newwidth Then
                newwidth = CInt(siz.Width)
            End If
        Next i

        ' 21 is also the minimum width. For example, if the widest item measures 80.4, CInt gives
        ' 80; with 10 items and MaxDropDownItems at 8, the width becomes 101.
        If cbo.Items.Count > cbo.MaxDropDownItems Then newwidth += 21

        cbo.DropDownWidth = newwidth        'set new width
        cbo.SelectedIndex = selIndex

        If dropped Then
            If Not cbo.DroppedDown Then cbo.DroppedDown = dropped
        End If

        cbo.Enabled = True
        cbo.Locked = locked
    End Sub

End Class
