''' <summary>
''' A small set-up dialog the map windows open in round 0 for one choice from a list; OK writes
''' the choice into the data, Cancel leaves it. The form that opened it stays disabled until then.
''' Types: 36 the people of historical unit nr; 37 the historical unit unit nr belongs to; 47 the
''' landscape type of hex (nr, nr2); 87 the regime owning hex (nr, nr2); 41 a new unit, of the
''' chosen regime, on the selected hex (game.SelectX, game.SelectY). tMap names the map of the hex
''' (-1 the map selected in EditObj); tNewGui also clears the new interface's map cache after a
''' change.
''' </summary>
Public Class Form3
    Inherits System.Windows.Forms.Form

    Dim formref As Form1
    Dim Data As DataClass
    Dim game As GameClass
    Dim type As Integer
    Dim nr As Integer
    Dim nr2 As Integer
    Dim map As Integer
    Dim newGui As Boolean
    ''' <summary>
    ''' The data value behind each list line.
    ''' </summary>
    Dim ChoiceValue() As Integer
    Dim ChoiceCounter As Integer

    Dim Label1 As Label
    Dim ListBox1 As ListBox
    Dim Button1 As Button
    Dim Button2 As Button

    Public Sub New(ByVal tformref As Form1)
        formref = tformref
        ' The opening window stays disabled until OK or Cancel enables it again.
        formref.Enabled = False

        Label1 = New Label
        Label1.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold, GraphicsUnit.Point)
        Label1.Location = New Point(20, 15)
        Label1.Size = New Size(400, 40)
        Label1.TextAlign = ContentAlignment.TopCenter
        ListBox1 = New ListBox
        ListBox1.Location = New Point(20, 60)
        ListBox1.Size = New Size(400, 330)
        Button1 = New Button
        Button1.Text = "OK"
        Button1.Location = New Point(90, 405)
        Button1.Size = New Size(110, 40)
        Button2 = New Button
        Button2.Text = "Cancel"
        Button2.Location = New Point(240, 405)
        Button2.Size = New Size(110, 40)
        AddHandler Button1.Click, AddressOf Button1_Click
        AddHandler Button2.Click, AddressOf Button2_Click
        AddHandler ListBox1.DoubleClick, AddressOf Button1_Click

        Me.ClientSize = New Size(440, 460)
        Me.ControlBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Choose"
        Me.Controls.Add(Label1)
        Me.Controls.Add(ListBox1)
        Me.Controls.Add(Button1)
        Me.Controls.Add(Button2)
    End Sub

    Public Sub Initialize(ByVal tData As DataClass, ByVal ttype As Integer, ByVal tnr As Integer, ByVal tnr2 As Integer, ByVal tGame As GameClass, Optional ByVal tMap As Integer = -1, Optional ByVal tNewGui As Boolean = False)
        Dim i As Integer
        Dim current As Integer

        Data = tData
        type = ttype
        nr = tnr
        nr2 = tnr2
        game = tGame
        If IsNothing(game) Then game = TGame
        map = tMap
        If map < 0 Then map = game.EditObj.MapSelected
        newGui = tNewGui
        ChoiceCounter = -1
        ReDim ChoiceValue(0)
        current = -1

        If type = 36 Then
            Label1.Text = "People of historical unit " & Data.HistoricalUnitObj(nr).Name
            AddChoice("(none)", -1)
            For i = 0 To Data.PeopleCounter
                AddChoice(Data.PeopleObj(i).Name, i)
            Next i
            current = Data.HistoricalUnitObj(nr).People
        ElseIf type = 37 Then
            Label1.Text = "Historical unit of " & Data.UnitObj(nr).Name
            AddChoice("(none)", -1)
            For i = 0 To Data.HistoricalUnitCounter
                AddChoice(Data.HistoricalUnitObj(i).Name, i)
            Next i
            current = Data.UnitObj(nr).Historical
        ElseIf type = 47 Then
            Label1.Text = "Landscape type of hex " & nr.ToString & "," & nr2.ToString
            For i = 0 To Data.LandscapeTypeCounter
                AddChoice(Data.LandscapeTypeObj(i).Name, i)
            Next i
            current = Data.MapObj(map).HexObj(nr, nr2).LandscapeType
        ElseIf type = 87 Then
            Label1.Text = "Regime owning hex " & nr.ToString & "," & nr2.ToString
            AddChoice("(none)", -1)
            For i = 0 To Data.RegimeCounter
                AddChoice(Data.RegimeObj(i).Name, i)
            Next i
            current = Data.MapObj(map).HexObj(nr, nr2).Regime
        ElseIf type = 41 Then
            Label1.Text = "Regime of the new unit on hex " & game.SelectX.ToString & "," & game.SelectY.ToString
            For i = 0 To Data.RegimeCounter
                AddChoice(Data.RegimeObj(i).Name, i)
            Next i
            current = Data.MapObj(map).HexObj(game.SelectX, game.SelectY).Regime
        End If

        For i = 0 To ChoiceCounter
            If ChoiceValue(i) = current Then ListBox1.SelectedIndex = i
        Next i
        Me.Show()
        Me.BringToFront()
        Me.Focus()
    End Sub

    Private Sub AddChoice(ByVal s As String, ByVal value As Integer)
        ChoiceCounter = ChoiceCounter + 1
        ReDim Preserve ChoiceValue(ChoiceCounter)
        ChoiceValue(ChoiceCounter) = value
        If IsNothing(s) Then s = ""
        ListBox1.Items.Add(value.ToString & ") " & s)
    End Sub

    ''' <summary>
    ''' OK writes the chosen line's value for the dialog's type. Nothing chosen changes nothing.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim value As Integer
        Dim u As Integer
        If ListBox1.SelectedIndex > -1 Then
            value = ChoiceValue(ListBox1.SelectedIndex)
            If type = 36 Then
                Data.HistoricalUnitObj(nr).People = value
            ElseIf type = 37 Then
                Data.UnitObj(nr).Historical = value
            ElseIf type = 47 Then
                Data.MapObj(map).HexObj(nr, nr2).LandscapeType = value
                ' Sprite 0 of the new type; the old sprite number belongs to the old type.
                Data.MapObj(map).HexObj(nr, nr2).SpriteNr = 0
            ElseIf type = 87 Then
                Data.MapObj(map).HexObj(nr, nr2).Regime = value
            ElseIf type = 41 Then
                u = Data.AddUnit(game.SelectX, game.SelectY, map)
                Data.UnitObj(u).Regime = value
                Data.UnitObj(u).Name = "New unit"
            End If
            If newGui Then game.EditObj.se1_map_data3cache_set = False
            game.EditObj.TempCoordList = New CoordList
        End If
        CloseDialog()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs)
        CloseDialog()
    End Sub

    Private Sub CloseDialog()
        Me.Close()
        ' Enabled again before Focus, because a disabled form can not take the focus.
        formref.Enabled = True
        formref.DoRefresh()
        formref.Show()
        formref.Focus()
    End Sub
End Class
