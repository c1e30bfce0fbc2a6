' Draws a regime's profile panels: either one group of three profiles with their current values,
' or one or two named profiles with a predicted change from a decision. Helper_AddProfileVisual
' reads values and picture data from string lists found through CheckStringlistID with the name
' "SE_Data". It then makes two passes. The first maps the passed profile names onto three fixed
' groups, and the second draws each panel through the IO_ calls. Each segment is tinted by whether
' the value sums of neighbouring profile pairs exceed 100. The only state carried from the first
' pass to the second is the resolved groups v1 and v2, while tx moves right for a second panel.
Partial Public Class EventRelatedClass
    Inherits Object

#Region "Variables"

#End Region

    ''' <summary>
    ''' A groupy of 1 to 3 selects a fixed group directly. Below 1, with a specificProfile longer
    ''' than one character, the passed names are matched to groups and their modifiers are applied
    ''' as a predicted change. tx and ty are the top-left of the first panel; tx is a ByVal copy
    ''' that the method shifts for a second panel. mode 1 draws the large layout with change
    ''' markers, mode 2 the compact one, and small only matters in mode 2, where it cuts the height
    ''' from 85 to 40. Any other mode computes values but draws nothing.
    ''' </summary>
    Public Sub Helper_AddProfileVisual(regimeId As Integer, groupy As Integer, specificProfile As String, specificModifier As Integer, specificProfile2 As String, specificModifier2 As Integer, tx As Integer, ty As Integer, Optional mode As Integer = 1, Optional small As Boolean = False)

        ' 1 = regular
        ' 2 = small


        Dim b4 As String = "SE_Data"
        Dim s5 As Integer
        Dim s3 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(b4, 256, 0, 0))
        ' s1 holds the current profile values. GetData2 matches the regime id in column 0 and the
        ' profile name in column 1, and returns column 2, which Val turns into a number (0 for
        ' text that does not start with a number).
        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(b4, 210, 0, 0))
        ' s8 is read with the same regime and name key, and its value is subtracted from the
        ' current one to give the shown change for a directly passed group. The variable is later
        ' reused for picture numbers. Its one read as a list index is in the a = False path, which
        ' draws a single panel, so that read always comes before the reuse.
        Dim s8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(b4, 255, 0, 0))
        ' Rows of s2 carry the regime id in column 0, a profile name in column 1 and a text in
        ' column 3. All matching rows are joined into the hover text of a change marker.
        Dim s2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(b4, 257, 0, 0))
        ' s9 is keyed by profile name in column 0. Columns 4 and 5 go to FindEventPic, and column
        ' 6 is the icon's cell in a strip of 32-pixel-wide cells.
        Dim s9 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(b4, 258, 0, 0))

        ' Segment tints follow the pair-sum rule used below. c1 (yellow) applies when both pairs
        ' that include the segment exceed 100, c3 (green) when only its pair with the next profile
        ' does, and c2 (red) when only its pair with the previous profile does. c4 (cyan at alpha
        ' 155) applies when neither pair exceeds 100, and it is also the fixed tint of single
        ' panels.
        Dim c1 As Color = Color.FromArgb(255, 255, 255, 0)
        Dim c2 As Color = Color.FromArgb(255, 255, 0, 0)
        Dim c3 As Color = Color.FromArgb(255, 0, 255, 0)
        Dim c4 As Color = Color.FromArgb(155, 0, 255, 255)

        ' s4, s15 and s16 hold a panel's three profile names in display order. s48 is scratch,
        ' first for the rotation swap and later for picture library names.
        Dim s4 As String = ""
        Dim s15 As String = ""
        Dim s16 As String = ""
        Dim s48 As String = ""

        ' s25, s13 and s22 are the values belonging to s4, s15 and s16, and they move with them
        ' when the order is rotated. s27 and s23 receive text widths from the drawing calls so
        ' that the next item can be placed after the text.
        Dim s25 As Integer
        Dim s13 As Integer
        Dim s22 As Integer
        Dim s23 As Integer
        Dim s27 As Integer
        Dim s28 As Integer


        s5 = 0

        ' s40 is the letter that picks the group's frame picture in mode 1, for example
        ' profileBig1b.png for the second group.
        Dim s40 As String = ""
        Dim s49 As String = ""

        Dim a As Boolean   ' true= single

        ' count is how many named profiles get their own panel; it only becomes 2 in name mode
        ' with a usable second name.
        Dim count As Integer = 1
        Dim i As Integer

        ' v1 and v2 hold the group found for the first and second name. They stay -1 until the
        ' first pass sets them, and become 0 when a name matches no group.
        Dim v1 As Integer = -1
        Dim v2 As Integer = -1

        a = False
        ' Name mode needs no group passed and a name of more than one character. A second panel
        ' also needs the second name to have more than one character. Example: groupy 0 with names
        ' "commerce" and "" gives a = True and count 1.
        If groupy < 1 And specificProfile.Length > 1 Then
            a = True
            If specificProfile2.Length > 1 Then
                count = 2
            End If
        End If

        ' Pass ii = 1 only resolves names to groups and draws nothing; pass ii = 2 draws. When a
        ' is False the first pass does no work, because each of its steps requires a = True.
        For ii As Integer = 1 To 2

            ' v3 records whether a narrow single panel was drawn earlier in this pass, which
            ' decides how far tx moves for the second panel. It is reset for each pass.
            Dim v3 As Boolean = False

            For i = 1 To count
                ' v4 suppresses drawing this panel. v5 marks a single-profile panel, which uses
                ' only one name, one value and slot 1 of the arrays.
                Dim v4 As Boolean = False
                Dim v5 As Boolean = False

                If a = True Then
                    If ii = 1 Then
                        groupy = 0
                        ' fist check if the stuff in brackets is a group description
                        For j As Integer = 1 To 3
                            ' The three fixed groups and their member names. The same triples are
                            ' set again in the drawing pass from the resolved group number.
                            If j = 1 Then
                                s4 = "democracy" : s15 = "autocracy" : s16 = "meritocracy"
                                s40 = "a"
                            End If
                            If j = 2 Then
                                s4 = "enforcement" : s15 = "commerce" : s16 = "government"
                                s40 = "b"
                            End If
                            If j = 3 Then
                                s4 = "fist" : s15 = "mind" : s16 = "heart"
                                s40 = "c"
                            End If


                            ' Only the passed name is lower-cased before it is compared with the
                            ' fixed trait names. i picks which of the two names is tested. groupy
                            ' is set to 0 before each name, so a name with no match leaves it at 0.
                            If s4 = specificProfile.ToLower And i = 1 Then
                                groupy = j
                                Exit For
                            End If
                            If s15 = specificProfile.ToLower And i = 1 Then
                                groupy = j
                                Exit For
                            End If
                            If s16 = specificProfile.ToLower And i = 1 Then
                                groupy = j
                                Exit For
                            End If
                            If s4 = specificProfile2.ToLower And i = 2 Then
                                groupy = j
                                Exit For
                            End If
                            If s15 = specificProfile2.ToLower And i = 2 Then
                                groupy = j
                                Exit For
                            End If
                            If s16 = specificProfile2.ToLower And i = 2 Then
                                groupy = j
                                Exit For
                            End If

                        Next
                        ' The group found for this name is kept per name, because groupy is
                        ' overwritten for each name and again in the drawing pass.
                        If i = 1 Then
                            v1 = groupy
                        End If
                        If i = 2 Then
                            v2 = groupy
                        End If

                    End If
                    ' The drawing pass takes each panel's group from what the first pass resolved,
                    ' not from the groupy argument.
                    If ii = 2 Then
                        If i = 1 Then
                            groupy = v1
                        End If
                        If i = 2 Then
                            groupy = v2
                        End If
                        ' When both names resolve to the same group, for example two traits of one
                        ' group, only the first panel is drawn. That panel already carries both
                        ' modifiers.
                        If i = 2 And v1 = v2 And v1 > 0 Then
                            v4 = True
                        End If

                        ' The second panel sits 280 pixels right of a group panel, or 124 pixels
                        ' right of a single panel. tx still moves when v4 skips the second panel,
                        ' but nothing is drawn after that.
                        If i = 2 And v3 = False Then
                            tx = tx + 280
                        End If
                        If i = 2 And v3 = True Then
                            tx = tx + 124
                        End If
                    End If
                End If

                ' A positive groupy loads that group's fixed names. Otherwise the panel shows only
                ' the passed name for this index. With a = False and groupy below 1, this still
                ' draws one single panel using specificProfile.
                If ii = 2 And v4 = False Then
                    If groupy > 0 Then
                        If groupy = 1 Then
                            s4 = "democracy" : s15 = "autocracy" : s16 = "meritocracy"
                            s40 = "a"
                        End If
                        If groupy = 2 Then
                            s4 = "enforcement" : s15 = "commerce" : s16 = "government"
                            s40 = "b"
                        End If
                        If groupy = 3 Then
                            s4 = "fist" : s15 = "mind" : s16 = "heart"
                            s40 = "c"
                        End If
                    Else
                        If i = 1 Then
                            s4 = specificProfile
                        End If
                        If i = 2 Then
                            s4 = specificProfile2
                        End If
                        v5 = True ' show one
                        ' v3 stays True for the rest of this pass, so a following second panel
                        ' uses the narrow 124-pixel offset.
                        v3 = True
                    End If


                    ' This is the value of the first displayed profile; a single panel needs no
                    ' other value.
                    s25 = Val(game.Data.StringListObj(s1).GetData2(0, regimeId, 1, s4, 2))
                    If v5 = False Then
                        s13 = Val(game.Data.StringListObj(s1).GetData2(0, regimeId, 1, s15, 2))
                        s22 = Val(game.Data.StringListObj(s1).GetData2(0, regimeId, 1, s16, 2))
                        ' Only a directly passed group is rotated so that its highest value comes
                        ' first. The cyclic order of the names is kept, so each profile still
                        ' neighbours the same two. Ties keep s4 first, and when s15 and s16 tie
                        ' above s4, s15 leads. Example: values 20, 50, 30 take this branch and
                        ' become 50, 30, 20, with names in the order s15, s16, s4. Groups reached
                        ' through names keep their fixed order.
                        If a = False Then
                            If s13 > s25 And s13 >= s22 Then
                                s5 = s25 : s48 = s4
                                s4 = s15
                                s25 = s13
                                s15 = s16
                                s13 = s22
                                s16 = s48
                                s22 = s5
                            ElseIf s22 > s25 And s22 > s13 Then
                                s5 = s25 : s48 = s4
                                s4 = s16
                                s25 = s22
                                s16 = s15
                                s22 = s13
                                s15 = s48
                                s13 = s5
                            End If
                        End If
                    End If

                    ' Both arrays are indexed 1 to 3 by display slot: a1 holds the marker's hover
                    ' text and a2 the shown change. Indexes 0 and 4 are never used.
                    Dim a1(4) As String
                    Dim a2(4) As Integer

                    For j As Integer = 1 To 3
                        ' A single panel fills only slot 1, and its other slots stay empty and 0.
                        If v5 = False Or j = 1 Then
                            a2(j) = 0
                            If a = False Then
                                Dim s17 As String
                                s17 = s4
                                s5 = s25
                                If j = 2 Then
                                    s17 = s15
                                    s5 = s13
                                End If
                                If j = 3 Then
                                    s17 = s16
                                    s5 = s22
                                End If

                                ' The shown change is the current value minus the s8 value for the
                                ' same regime and lowercased name. Example: 45 now and 40 in s8
                                ' gives a2(j) = 5.
                                s23 = Val(game.Data.StringListObj(s8).GetData2(0, regimeId, 1, s17.ToLower, 2))
                                a2(j) = s5 - s23
                                Dim t1 As String = ""
                                ' Scans the rows of s2, and every row that matches the regime and
                                ' the name (ignoring case) adds its column 3 text, one per line.
                                ' With no match the text stays empty, so a zero change then draws
                                ' no marker.
                                For s6 As Integer = 0 To game.Data.StringListObj(s2).Length
                                    If CInt(Val(game.Data.StringListObj(s2).Data(s6, 0))) = regimeId AndAlso LCase(game.Data.StringListObj(s2).Data(s6, 1)) = s17.ToLower Then
                                        If t1.Length > 0 Then
                                            t1 = t1 + vbNewLine
                                        End If
                                        t1 = t1 + game.Data.StringListObj(s2).Data(s6, 3)
                                    End If
                                Next

                                a1(j) = t1
                            Else
                                ' In name mode the change is not read from s8. It is the modifier
                                ' that the decision would apply.
                                Dim s17 As String
                                s17 = s4
                                s5 = s25

                                a1(j) = ""

                                If j = 2 Then
                                    s17 = s15
                                    s5 = s13
                                End If
                                If j = 3 Then
                                    s17 = s16
                                    s5 = s22
                                End If
                                ' Each slot's name is compared with both passed names, ignoring
                                ' case. A match adds the modifier to the slot's value too, so the
                                ' numbers and tints already show the result of the decision. If
                                ' both names are the same, both modifiers add up. Example: slot 2
                                ' "commerce" at 30, specificProfile "Commerce" and modifier 5 give
                                ' a2(2) = 5 and s13 = 35.
                                If s17.ToLower = specificProfile.ToLower Then
                                    a2(j) = specificModifier
                                    If j = 1 Then
                                        s25 = s25 + specificModifier
                                    End If
                                    If j = 2 Then
                                        s13 = s13 + specificModifier
                                    End If
                                    If j = 3 Then
                                        s22 = s22 + specificModifier
                                    End If
                                End If
                                If s17.ToLower = specificProfile2.ToLower Then
                                    a2(j) += specificModifier2
                                    If j = 1 Then
                                        s25 = s25 + specificModifier2
                                    End If
                                    If j = 2 Then
                                        s13 = s13 + specificModifier2
                                    End If
                                    If j = 3 Then
                                        s22 = s22 + specificModifier2
                                    End If
                                End If

                                ' Positive changes get an explicit "+"; negative ones already
                                ' carry "-" from ToString. A zero change leaves a1 empty, so it
                                ' draws no marker.
                                s49 = a2(j).ToString
                                If a2(j) > 0 Then
                                    s49 = "+" + s49
                                End If
                                If a2(j) <> 0 Then
                                    a1(j) = "Predicted " + s49 + " change to Profile '" + s17 + "' if you take this decision." + vbNewLine + "Color code is taking into account the predicted change."
                                End If

                            End If
                        End If

                    Next

                    ' Large layout: three tinted segment pictures, all at the same position and
                    ' size, for a group, or one 100-pixel-wide segment for a single profile.
                    ' Either is followed by an untinted frame picture.
                    If mode = 1 Then
                        Dim c5 As Color
                        c5 = c1
                        If v5 = False Then

                            ' Tint of the first segment, from its pair with the next profile (s25
                            ' + s13) and its pair with the previous one (s22 + s25). The four
                            ' conditions are exclusive and cover every case, so exactly one sets
                            ' c5. Example: values 60, 50, 10 give 110 and 70, so this segment is
                            ' green.
                            If s25 + s13 > 100 And s22 + s25 <= 100 Then
                                c5 = c3
                            End If
                            If s25 + s13 > 100 And s22 + s25 > 100 Then
                                c5 = c1
                            End If
                            If s25 + s13 <= 100 And s22 + s25 <= 100 Then
                                c5 = c4
                            End If
                            If s25 + s13 <= 100 And s22 + s25 > 100 Then
                                c5 = c2
                            End If
                            IO_AddTemporaryPic(tx, ty, 256, 70, "shadow/interface/profileBig2.png", c5, 0)
                            ' The second segment pairs with s22 as its next profile and s25 as its
                            ' previous. With 60, 50, 10 the sums are 60 and 110, so it is red.
                            If s13 + s22 > 100 And s25 + s13 <= 100 Then
                                c5 = c3
                            End If
                            If s13 + s22 > 100 And s25 + s13 > 100 Then
                                c5 = c1
                            End If
                            If s13 + s22 <= 100 And s25 + s13 <= 100 Then
                                c5 = c4
                            End If
                            If s13 + s22 <= 100 And s25 + s13 > 100 Then
                                c5 = c2
                            End If
                            IO_AddTemporaryPic(tx, ty, 256, 70, "shadow/interface/profileBig3.png", c5, 0)
                            ' The third segment wraps around, pairing with s25 as its next profile
                            ' and s13 as its previous. With 60, 50, 10 the sums are 70 and 60, so
                            ' it is cyan.
                            If s22 + s25 > 100 And s13 + s22 <= 100 Then
                                c5 = c3
                            End If
                            If s22 + s25 > 100 And s13 + s22 > 100 Then
                                c5 = c1
                            End If
                            If s22 + s25 <= 100 And s13 + s22 <= 100 Then
                                c5 = c4
                            End If
                            If s22 + s25 <= 100 And s13 + s22 > 100 Then
                                c5 = c2
                            End If
                            IO_AddTemporaryPic(tx, ty, 256, 70, "shadow/interface/profileBig4.png", c5, 0)
                            IO_AddTemporaryPic(tx, ty, 256, 70, "shadow/interface/profileBig1" + s40 + ".png", Color.White, 0)
                        Else
                            c5 = c4
                            IO_AddTemporaryPic(tx, ty, 100, 70, "shadow/interface/profileBig5.png", c5, 0)
                            IO_AddTemporaryPic(tx, ty, 100, 70, "shadow/interface/profileBig1single.png", Color.White, 0)
                        End If
                        ' A single panel's label, value and icon are moved 19 pixels left. The
                        ' shift is undone after the change marker, so the second-panel offset is
                        ' still measured from this panel's origin.
                        If v5 = True Then
                            tx = tx - 19

                        End If
                        ' The label text is the name prefixed with "{profile}", the same key form
                        ' used for hover-text rows in mode 2.
                        IO_AddTextCenter("{profile}" + s4, tx + 0, ty + 11, 139, IO_ColNr.Black, IO_FontNr.VerySmall)
                        ' The returned width of the value text positions the change marker just
                        ' after the number.
                        s27 = IO_AddTextAndReturnWidth(s25.ToString, tx + 96 + 5 - 30, ty + 29, 80, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                        ' pics
                        s48 = game.Data.StringListObj(s9).GetData(0, s4, 4)
                        ' Icon lookup: FindEventPic takes the number from column 5 and the name
                        ' from column 4 and returns the picture drawn from. Column 6 picks the
                        ' cell, so a value of 3 draws source x 96 to 128 of the strip.
                        s8 = Val(game.Data.StringListObj(s9).GetData(0, s4, 5))
                        s3 = game.Data.FindEventPic(s8, s48)
                        s28 = Val(game.Data.StringListObj(s9).GetData(0, s4, 6))

                        IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 96 - 26 - 30, ty + 30, 32, 32, s3)
                        ' A positive change draws a green marker with "+n" and a negative one a
                        ' red marker with its signed number. A zero change draws a green "0" only
                        ' when the hover text is longer than one character, which happens for a
                        ' directly passed group whose s2 rows matched. a1(1) is passed with the
                        ' marker picture.
                        If a2(1) > 0 Then
                            IO_AddTemporaryPic(tx + 93 + 5 + s27 - 60, ty + 57, 24, 16, "shadow/interface/greenball.png", Color.White, 0, a1(1), 0, "", 0)
                            IO_AddTextCenter("+" + a2(1).ToString, tx + 93 + 5 + s27 - 12 - 60, ty + 59, 48, IO_ColNr.White, IO_FontNr.Small)
                        ElseIf a2(1) < 0 Then
                            IO_AddTemporaryPic(tx + 93 + 5 + s27 - 60, ty + 57, 24, 16, "shadow/interface/redball.png", Color.White, 0, a1(1), 0, "", 0)
                            IO_AddTextCenter(a2(1).ToString, tx + 93 + 5 + s27 - 12 - 60, ty + 59, 48, IO_ColNr.White, IO_FontNr.Small)
                        Else
                            If a1(1).Length > 1 Then
                                IO_AddTemporaryPic(tx + 93 + 5 + s27 - 60, ty + 57, 24, 16, "shadow/interface/greenball.png", Color.White, 0, a1(1), 0, "", 0)
                                IO_AddTextCenter("0", tx + 93 + 5 + s27 - 12 - 60, ty + 59, 48, IO_ColNr.White, IO_FontNr.Small)
                            End If
                        End If

                        If v5 = True Then
                            tx = tx + 19
                        End If

                        ' Rows for the second and third profile are placed after their label's
                        ' width, with a 16-pixel icon. The third row repeats the second 33 pixels
                        ' lower, and the markers follow the same sign rule as the first.
                        If v5 = False Then

                            ' second

                            s23 = IO_AddTextAndReturnWidth("{profile}" + s15, tx + 197 - 67, ty + 9, 130, IO_ColNr.Black, IO_FontNr.VerySmall)
                            s27 = IO_AddTextAndReturnWidth(s13.ToString, tx + 197 + 24 + s23 - 74, ty + 6, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                            s48 = game.Data.StringListObj(s9).GetData(0, s15, 4)
                            s8 = Val(game.Data.StringListObj(s9).GetData(0, s15, 5))
                            s3 = game.Data.FindEventPic(s8, s48)
                            s28 = Val(game.Data.StringListObj(s9).GetData(0, s15, 6))
                            IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 197 + 7 + s23 - 74, ty + 10, 16, 16, s3)
                            If a2(2) > 0 Then
                                IO_AddTemporaryPic(tx + 197 + 24 + s23 + s27 - 74 + 0, ty + 10, 24, 16, "shadow/interface/greenball.png", Color.White, 0, a1(2), 0, "", 0)
                                IO_AddTextCenter("+" + a2(2).ToString, tx + 197 + 24 + s23 + s27 - 74 + 0 - 12, ty + 12, 48, IO_ColNr.White, IO_FontNr.Small)
                            ElseIf a2(2) < 0 Then
                                IO_AddTemporaryPic(tx + 197 + 24 + s23 + s27 - 74 + 0, ty + 10, 24, 16, "shadow/interface/redball.png", Color.White, 0, a1(2), 0, "", 0)
                                IO_AddTextCenter(a2(2).ToString, tx + 197 + 24 + s23 + s27 - 74 + 0 - 12, ty + 12, 48, IO_ColNr.White, IO_FontNr.Small)
                            Else
                                If a1(2).Length > 1 Then
                                    IO_AddTemporaryPic(tx + 197 + 24 + s23 + s27 - 74 + 0, ty + 10, 24, 16, "shadow/interface/greenball.png", Color.White, 0, a1(2), 0, "", 0)
                                    IO_AddTextCenter("0", tx + 197 + 24 + s23 + s27 - 74 + 0 - 12, ty + 12, 48, IO_ColNr.White, IO_FontNr.Small)
                                End If
                            End If

                            s23 = IO_AddTextAndReturnWidth("{profile}" + s16, tx + 197 - 67, ty + 9 + 33, 130, IO_ColNr.Black, IO_FontNr.VerySmall)
                            s27 = IO_AddTextAndReturnWidth(s22.ToString, tx + 197 + 24 + s23 - 74, ty + 6 + 33, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                            s48 = game.Data.StringListObj(s9).GetData(0, s16, 4)
                            s8 = Val(game.Data.StringListObj(s9).GetData(0, s16, 5))
                            s3 = game.Data.FindEventPic(s8, s48)
                            s28 = Val(game.Data.StringListObj(s9).GetData(0, s16, 6))
                            IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 197 + 7 + s23 - 74, ty + 10 + 33, 16, 16, s3)
                            If a2(3) > 0 Then
                                IO_AddTemporaryPic(tx + 197 + 24 + s23 + s27 - 74 + 0, ty + 10 + 33, 24, 16, "shadow/interface/greenball.png", Color.White, 0, a1(3), 0, "", 0)
                                IO_AddTextCenter("+" + a2(3).ToString, tx + 197 + 24 + s23 + s27 - 74 + 0 - 12, ty + 12 + 33, 48, IO_ColNr.White, IO_FontNr.Small)
                            ElseIf a2(3) < 0 Then
                                IO_AddTemporaryPic(tx + 197 + 24 + s23 + s27 - 74 + 0, ty + 10 + 33, 24, 16, "shadow/interface/redball.png", Color.White, 0, a1(3), 0, "", 0)
                                IO_AddTextCenter(a2(3).ToString, tx + 197 + 24 + s23 + s27 - 74 + 0 - 12, ty + 12 + 33, 48, IO_ColNr.White, IO_FontNr.Small)
                            Else
                                If a1(3).Length > 1 Then
                                    IO_AddTemporaryPic(tx + 197 + 24 + s23 + s27 - 74 + 0, ty + 10 + 33, 24, 16, "shadow/interface/greenball.png", Color.White, 0, a1(3), 0, "", 0)
                                    IO_AddTextCenter("0", tx + 197 + 24 + s23 + s27 - 74 + 0 - 12, ty + 12 + 33, 48, IO_ColNr.White, IO_FontNr.Small)
                                End If
                            End If
                        End If
                    End If

                    ' Compact layout. It draws no change markers, but in name mode the shown
                    ' values and tints already include the modifiers.
                    If mode = 2 Then
                        Dim c5 As Color

                        s3 = game.Data.FindEventPic(112, "SE_Present")

                        c5 = c1
                        If v5 = True Then
                            c5 = c4
                            IO_AddTemporaryPic(tx, ty, 65, 85, "shadow/interface/profileSmall1single2.png", c5, 0)
                            IO_AddTemporaryPic(tx, ty, 65, 85, "shadow/interface/profileSmall1single.png", Color.White, 0)
                            ' Hover texts come from the list given by RuleVar(951), with rows
                            ' keyed by "{profile}" plus the profile name.
                            Dim s35 As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(951))

                            Dim b0 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 1)
                            Dim b1 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 2)
                            Dim b2 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 4)
                            Dim b3 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 5)
                            ' The hover text is column 1 in capitals, a blank line, column 2,
                            ' another blank line, then column 5. CustomMouseOverLookups then gets
                            ' the profile name with the text.
                            Dim ss35 As String = b0.ToUpper + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b1 + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b3
                            ss35 = game.HandyFunctionsObj.CustomMouseOverLookups(ss35, s4)


                            If small = False Then
                                ' A hover area carrying the text covers the single panel, 63 by
                                ' 85, or 60 by 40 when small.
                                IO_AddEventPic(tx, ty, 63, 85, -1, ss35, -1)
                            End If
                            If small = True Then
                                IO_AddEventPic(tx, ty, 60, 40, -1, ss35, -1)
                            End If

                            If small = False Then
                                IO_AddTextCenter(s25.ToString, tx - 9, ty + 43, 82, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                            End If

                            If small = True Then
                                IO_AddText(s25.ToString, tx + 22, ty + 3, 79, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                            End If
                            s48 = game.Data.StringListObj(s9).GetData(0, s4, 4)
                            s8 = Val(game.Data.StringListObj(s9).GetData(0, s4, 5))
                            s3 = game.Data.FindEventPic(s8, s48)
                            s28 = Val(game.Data.StringListObj(s9).GetData(0, s4, 6))
                            If small = False Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 46 - 6 - 24, ty + 19, 32, 32, s3)
                            End If
                            If small = True Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 2, ty + 10, 22, 22, s3)

                            End If
                        Else
                            ' profile group

                            ' first
                            Dim s35 As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(951))

                            Dim b0 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 1)
                            Dim b1 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 2)
                            Dim b2 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 4)
                            Dim b3 As String = game.Data.StringListObj(s35).GetData(0, "{profile}" + s4, 5)
                            Dim ss35 As String = b0.ToUpper + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b1 + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b3
                            ss35 = game.HandyFunctionsObj.CustomMouseOverLookups(ss35, s4)

                            ' The segment tints use the same pair-sum rule as mode 1, segment by
                            ' segment.
                            If s25 + s13 > 100 And s22 + s25 <= 100 Then
                                c5 = c3
                            End If
                            If s25 + s13 > 100 And s22 + s25 > 100 Then
                                c5 = c1
                            End If
                            If s25 + s13 <= 100 And s22 + s25 <= 100 Then
                                c5 = c4
                            End If
                            If s25 + s13 <= 100 And s22 + s25 > 100 Then
                                c5 = c2
                            End If

                            ' Small swaps each picture for its VerySmall variant with height 40
                            ' instead of 85, and moves the texts and icons to fit.
                            If small = False Then
                                IO_AddTemporaryPic(tx, ty, 146, 85, "shadow/interface/profileSmall2.png", c5, 0)
                            End If
                            If small = True Then
                                IO_AddTemporaryPic(tx, ty, 146, 40, "shadow/interface/profileVerySmall2.png", c5, 0)
                            End If
                            If small = False Then
                                ' The first profile's hover area is the left 63 pixels over the
                                ' full height.
                                IO_AddEventPic(tx, ty, 63, 85, -1, ss35, -1)
                            End If
                            If small = True Then
                                IO_AddEventPic(tx, ty, 60, 40, -1, ss35, -1)
                            End If
                            ' second
                            b0 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s15, 1)
                            b1 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s15, 2)
                            b2 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s15, 4)
                            b3 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s15, 5)
                            ss35 = b0.ToUpper + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b1 + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b3
                            ss35 = game.HandyFunctionsObj.CustomMouseOverLookups(ss35, s15)

                            If s13 + s22 > 100 And s25 + s13 <= 100 Then
                                c5 = c3
                            End If
                            If s13 + s22 > 100 And s25 + s13 > 100 Then
                                c5 = c1
                            End If
                            If s13 + s22 <= 100 And s25 + s13 <= 100 Then
                                c5 = c4
                            End If
                            If s13 + s22 <= 100 And s25 + s13 > 100 Then
                                c5 = c2
                            End If
                            If small = False Then
                                IO_AddTemporaryPic(tx, ty, 146, 85, "shadow/interface/profileSmall3.png", c5, 0)
                            End If
                            If small = True Then
                                IO_AddTemporaryPic(tx, ty, 146, 40, "shadow/interface/profileVerySmall3.png", c5, 0)
                            End If
                            If small = False Then
                                ' The second profile's hover area is the top half of the right
                                ' part, 83 pixels wide.
                                IO_AddEventPic(tx + 63, ty, 83, 42, -1, ss35, -1)
                            End If
                            If small = True Then
                                IO_AddEventPic(tx + 63, ty, 83, 19, -1, ss35, -1)
                            End If
                            ' last
                            b0 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s16, 1)
                            b1 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s16, 2)
                            b2 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s16, 4)
                            b3 = game.Data.StringListObj(s35).GetData(0, "{profile}" + s16, 5)
                            ss35 = b0.ToUpper + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b1 + ChrW(13) + ChrW(10) + ChrW(13) + ChrW(10) + b3
                            ss35 = game.HandyFunctionsObj.CustomMouseOverLookups(ss35, s16)
                            If s22 + s25 > 100 And s13 + s22 <= 100 Then
                                c5 = c3
                            End If
                            If s22 + s25 > 100 And s13 + s22 > 100 Then
                                c5 = c1
                            End If
                            If s22 + s25 <= 100 And s13 + s22 <= 100 Then
                                c5 = c4
                            End If
                            If s22 + s25 <= 100 And s13 + s22 > 100 Then
                                c5 = c2
                            End If


                            If small = False Then
                                IO_AddTemporaryPic(tx, ty, 146, 85, "shadow/interface/profileSmall4.png", c5, 0)
                            End If
                            ' The untinted frame is drawn after all three tinted segments.
                            If small = False Then
                                IO_AddTemporaryPic(tx, ty, 146, 85, "shadow/interface/profileSmall1.png", Color.White, 0)
                            End If
                            If small = True Then
                                IO_AddTemporaryPic(tx, ty, 146, 40, "shadow/interface/profileVerySmall4.png", c5, 0)
                            End If
                            If small = True Then
                                IO_AddTemporaryPic(tx, ty, 146, 40, "shadow/interface/profileVerySmall1.png", Color.White, 0)
                            End If


                            If small = False Then
                                ' The third profile's hover area is the bottom half of the right
                                ' part, starting 43 pixels down, or 20 when small.
                                IO_AddEventPic(tx + 63, ty + 43, 83, 42, -1, ss35, -1)
                            End If
                            If small = True Then
                                IO_AddEventPic(tx + 63, ty + 20, 83, 19, -1, ss35, -1)
                            End If

                            If small = False Then
                                ' The first profile's value and 32-pixel icon sit in the left
                                ' part, like in a single panel.
                                IO_AddTextCenter(s25.ToString, tx - 9, ty + 43, 82, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                            End If

                            If small = True Then
                                IO_AddText(s25.ToString, tx + 22, ty + 3, 79, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                            End If
                            s48 = game.Data.StringListObj(s9).GetData(0, s4, 4)
                            s8 = Val(game.Data.StringListObj(s9).GetData(0, s4, 5))
                            s3 = game.Data.FindEventPic(s8, s48)
                            s28 = Val(game.Data.StringListObj(s9).GetData(0, s4, 6))

                            If small = False Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 46 - 6 - 24, ty + 19, 32, 32, s3)
                            End If
                            If small = True Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 2, ty + 10, 22, 22, s3)
                            End If


                            If small = False Then
                                ' The second and third values are stacked in the right part, each
                                ' with a smaller icon to its left. The widths returned into s23
                                ' are not used to place anything here.
                                s23 = IO_AddTextAndReturnWidth(s13.ToString, tx + 66 + 26 + 21, ty + 8, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                            End If
                            If small = True Then
                                s23 = IO_AddTextAndReturnWidth(s13.ToString, tx + 66 + 26 + 17, ty - 3, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                            End If
                            s48 = game.Data.StringListObj(s9).GetData(0, s15, 4)
                            s8 = Val(game.Data.StringListObj(s9).GetData(0, s15, 5))
                            s3 = game.Data.FindEventPic(s8, s48)
                            s28 = Val(game.Data.StringListObj(s9).GetData(0, s15, 6))

                            If small = False Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 66 + 0 + 12, ty + 6, 32, 32, s3)
                            End If
                            If small = True Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 66 + 8 + 17, ty + 2, 16, 16, s3)
                            End If
                            If small = False Then
                                s23 = IO_AddTextAndReturnWidth(s22.ToString, tx + 66 + 26 + 21, ty + 5 + 44, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                            End If
                            If small = True Then
                                s23 = IO_AddTextAndReturnWidth(s22.ToString, tx + 66 + 26 + 17, ty + 17, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                            End If

                            s48 = game.Data.StringListObj(s9).GetData(0, s16, 4)
                            s8 = Val(game.Data.StringListObj(s9).GetData(0, s16, 5))
                            s3 = game.Data.FindEventPic(s8, s48)
                            s28 = Val(game.Data.StringListObj(s9).GetData(0, s16, 6))


                            If small = False Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 66 + 0 + 12, ty + 3 + 44, 32, 32, s3)
                            End If
                            If small = True Then
                                IO_AddEventPicFromSheet(s28 * 32, 0, 32, 32, tx + 66 + 8 + 17, ty + 22, 16, 16, s3)
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub

End Class
