''' <summary>
''' A text-editing dialog that disables the owner form while it is open. Initialize picks one text
''' field, using a type code and one or two indices, loads it into TextBox1, sets a matching prompt
''' and shows the form. Button1 writes the edited text back to that same field. For type 7 it sends
''' the text as a message between regimes instead. Button2 closes without writing. Both buttons then
''' close the dialog and re-enable, refresh and focus the owner.
''' </summary>
Public Class Form2
    Dim formref As Form1
    Sub New(ByVal tformref As Form)
        ' Dit aanroepen is vereist voor de Windows Form-ontwerper.
        formref = tformref
        ' The owner stays disabled until Button1 or Button2 runs, so the user cannot change it
        ' while this dialog is open.
        formref.Enabled = False
        InitializeComponent()
    End Sub

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' The type code picks the field, nr is the main index into the matching collection, and nr2 is
    ''' used only by type 3 as the command index.
    ''' </summary>
    Public type As Integer
    Public nr As Integer
    Public nr2 As Integer
    Public Data As DataClass
    ''' <summary>
    ''' Initialize must be called after construction, because it fills the controls and also shows
    ''' the form. Type codes outside 1 to 14 leave the text and prompt unchanged.
    ''' </summary>
    Public Sub Initialize(ByVal tData As DataClass, ByVal ttype As Integer, ByVal tnr As Integer, Optional ByVal tnr2 As Integer = -1)
        type = ttype
        nr = tnr
        nr2 = tnr2
        Data = tData
        Me.BringToFront()


        ' For example, type 3 with nr 2 and nr2 5 loads
        ' Data.EventObj(2).CommandList(5).DataString. Type 7 loads nothing, so the message box
        ' starts empty.
        If type = 1 Then
            TextBox1.Text = Data.SFTypeObj(nr).Description
        ElseIf type = 2 Then
            TextBox1.Text = Data.Description
        ElseIf type = 3 Then
            TextBox1.Text = Data.EventObj(nr).CommandList(nr2).DataString
        ElseIf type = 4 Then
            TextBox1.Text = Data.ActionCardObj(nr).Text
        ElseIf type = 5 Then
            TextBox1.Text = Data.ResearchObj(nr).Text
        ElseIf type = 6 Then
            TextBox1.Text = Data.HistoricalUnitObj(nr).Descript
        ElseIf type = 8 Then
            TextBox1.Text = Data.LocTypeObj(nr).Description
        ElseIf type = 9 Then
            TextBox1.Text = Data.ActionCardObj(nr).MouseOver
        ElseIf type = 10 Then
            TextBox1.Text = Data.LandscapeTypeObj(nr).Description
        ElseIf type = 11 Then
            TextBox1.Text = Data.PeopleObj(nr).Description
        ElseIf type = 12 Then
            TextBox1.Text = Data.StringListObj(nr).Description
        ElseIf type = 13 Then
            TextBox1.Text = Data.LibraryObj(nr).information
        ElseIf type = 14 Then
            TextBox1.Text = Data.LibVarObj(nr).information
        End If
        Button1.Text = "OK"

        If type = 1 Then
            Label1.Text = "Give description for SFType"
        End If
        If type = 2 Then
            Label1.Text = "Give scenario description"
        End If
        If type = 3 Then
            Label1.Text = "Give Message2 text"
        End If
        If type = 4 Then
            Label1.Text = "Give Action Card Text"
        End If
        If type = 5 Then
            Label1.Text = "Give Researchfield description Text"
        End If
        If type = 6 Then
            Label1.Text = "Give Commander description Text"
        End If
        If type = 7 Then
            ' Type 7 names the regime from TGame.Data rather than from the Data passed in.
            Label1.Text = "Text Message for " + TGame.Data.RegimeObj(nr).Name
        End If
        If type = 8 Then
            Label1.Text = "Give LocType description Text"
        End If
        If type = 9 Then
            Label1.Text = "Give Actioncard Mouse over text"
        End If
        If type = 10 Then
            Label1.Text = "Give description for landscape type"
        End If
        If type = 11 Then
            Label1.Text = "Give description for people"
        End If
        If type = 12 Then
            Label1.Text = "Give description for stringlist"
        End If
        If type = 13 Then
            Label1.Text = "Give description for library"
        End If
        If type = 14 Then
            Label1.Text = "Give description for libvar"
        End If
        ' The form is shown without blocking, so the caller returns at once; the buttons do the
        ' rest of the work.
        Me.Show()
        Me.Focus()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Each branch writes back to the same field its type code read in Initialize.
        If type = 1 Then
            Data.SFTypeObj(nr).Description = TextBox1.Text
        ElseIf type = 2 Then
            Data.Description = TextBox1.Text
        ElseIf type = 3 Then
            Data.EventObj(nr).CommandList(nr2).DataString = TextBox1.Text
        ElseIf type = 4 Then
            Data.ActionCardObj(nr).Text = TextBox1.Text
        ElseIf type = 5 Then
            Data.ResearchObj(nr).Text = TextBox1.Text
        ElseIf type = 6 Then
            Data.HistoricalUnitObj(nr).Descript = TextBox1.Text
        ElseIf type = 7 Then
            ' A message is sent only when it has 2 to 3999 characters. A single character cancels
            ' and still closes the dialog. Text of 4000 or more exits before closing, so the user
            ' can shorten it.
            If Len(TextBox1.Text) > 1 And Len(TextBox1.Text) < 4000 Then
                ' Two messages are added: one to regime nr, and a copy labelled as your message to
                ' the regime whose turn it is.
                TGame.HandyFunctionsObj.AddMessageForOne("MESSAGE FROM " + TGame.Data.RegimeObj(TGame.Data.Turn).Name + vbCrLf + vbCrLf + "'" + TextBox1.Text + "'", nr, -1, 0, "", "")
                TGame.HandyFunctionsObj.AddMessageForOne("YOUR MESSAGE TO " + TGame.Data.RegimeObj(nr).Name + vbCrLf + vbCrLf + "'" + TextBox1.Text + "'", TGame.Data.Turn, -1, 0, "", "")
                MsgBox("Your message has been sent!", , "Shadow Empire : Planetary Conquest")
            Else
                If Len(TextBox1.Text) >= 4000 Then
                    MsgBox("To many characters. currently " + Str(Len(TextBox1.Text)) + ". should be less then 1000", , "Shadow Empire : Planetary Conquest")
                    Exit Sub
                Else
                    MsgBox("Cancelled. Your message has not been sent because there was 1 or less characters in it.", , "Shadow Empire : Planetary Conquest")
                End If
            End If
        ElseIf type = 8 Then
            Data.LocTypeObj(nr).Description = TextBox1.Text
        ElseIf type = 9 Then
            Data.ActionCardObj(nr).MouseOver = TextBox1.Text
        ElseIf type = 10 Then
            Data.LandscapeTypeObj(nr).Description = TextBox1.Text
        ElseIf type = 11 Then
            Data.PeopleObj(nr).Description = TextBox1.Text
        ElseIf type = 12 Then
            Data.StringListObj(nr).Description = TextBox1.Text
        ElseIf type = 13 Then
            Data.LibraryObj(nr).information = TextBox1.Text
        ElseIf type = 14 Then
            Data.LibVarObj(nr).information = TextBox1.Text
        End If

        ' After the dialog closes, the owner is re-enabled and refreshed, so it shows any value
        ' just written.
        Me.Close()
        formref.Enabled = True
        formref.DoRefresh()

        formref.Show()
        formref.Focus()
    End Sub

    ''' <summary>
    ''' Cancel skips the write-back but restores the owner in the same way as OK.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
        formref.Enabled = True
        formref.DoRefresh()
        formref.Show()
        formref.Focus()
    End Sub
End Class
