''' <summary>
''' A dynamic message (message popups, dynamic areas and PDF reports) read from its markup. The
''' markup is a row of [element]...[/element] blocks, each holding [tag]value[/tag] pairs:
''' [type] is text, picture, option or pagebreak; [pos]x,y,w,h,center[/pos] or the single tags
''' [x] [y] [w] [h] [center] place it; [fontname] [fontsize] [fontstyle] [lineheight] [text] and
''' [color]r,g,b,a[/color] describe text; [image] (page background), [eventpicture] and
''' [historicalunitportrait] give pictures; [optiontitle] [optiontext] [optionpp] [optionevent]
''' and [optiontempvar]v0,v1,...,v10[/optiontempvar] describe a decision option.
''' elementCounter is the index of the last element, -1 when there is none.
''' </summary>
Public Class DynamicData
    Public Structure DynamicElement
        Public type As DynamicType
        Public x As Integer
        Public y As Integer
        Public w As Integer
        Public h As Integer
        Public center As Boolean
        Public fontName As String
        Public fontSize As Integer
        Public fontStyle As Integer
        Public lineHeight As Integer
        Public texty As String
        Public color As Color
        Public image As String
        Public eventPicture As Integer
        Public historicalUnitPortrait As Integer
        Public optiontitle As String
        Public optiontext As String
        Public optionpp As Integer
        Public optionevent As Integer
        Public optiontempvar() As Integer
    End Structure

    Public element() As DynamicElement
    Public elementCounter As Integer

    Public Sub New(ByVal texty As String)
        Dim blockStart As Integer
        Dim blockEnd As Integer
        Dim block As String
        Dim tagStart As Integer
        Dim tagEnd As Integer
        Dim tagName As String
        Dim tagValue As String
        Dim parts() As String
        Dim closeAt As Integer
        Dim i As Integer
        Dim colorSet As Boolean
        Dim el As DynamicElement

        elementCounter = -1
        ReDim element(0)
        If IsNothing(texty) Then Exit Sub

        blockStart = InStr(texty, "[element]")
        Do While blockStart > 0
            blockEnd = InStr(blockStart, texty, "[/element]")
            If blockEnd < 1 Then blockEnd = Len(texty) + 1
            block = Mid(texty, blockStart + 9, blockEnd - blockStart - 9)

            el = New DynamicElement
            el.type = DynamicType.None
            el.fontName = ""
            el.texty = ""
            el.image = ""
            el.optiontitle = ""
            el.optiontext = ""
            el.eventPicture = -1
            ' The line height of the Regular IO font, so a text without one still wraps.
            el.lineHeight = 20
            ReDim el.optiontempvar(10)
            colorSet = False

            ' Each [tag] runs to its own [/tag], so a text may hold other bracketed words.
            tagStart = InStr(block, "[")
            Do While tagStart > 0
                tagEnd = InStr(tagStart, block, "]")
                If tagEnd < 1 Then Exit Do
                tagName = LCase(Mid(block, tagStart + 1, tagEnd - tagStart - 1))
                closeAt = InStr(tagEnd, block, "[/" & tagName & "]", CompareMethod.Text)
                If tagName.StartsWith("/") Or closeAt < 1 Then
                    tagStart = InStr(tagEnd, block, "[")
                    Continue Do
                End If
                tagValue = Mid(block, tagEnd + 1, closeAt - tagEnd - 1)
                Select Case tagName
                    Case "type"
                        Select Case LCase(Trim(tagValue))
                            Case "text"
                                el.type = DynamicType.TextField
                            Case "picture"
                                el.type = DynamicType.PictureField
                            Case "option"
                                el.type = DynamicType.OptionField
                            Case "pagebreak"
                                el.type = DynamicType.PageBreak
                        End Select
                    Case "pos"
                        parts = tagValue.Split(","c)
                        If parts.Length > 0 Then el.x = CInt(Val(parts(0)))
                        If parts.Length > 1 Then el.y = CInt(Val(parts(1)))
                        If parts.Length > 2 Then el.w = CInt(Val(parts(2)))
                        If parts.Length > 3 Then el.h = CInt(Val(parts(3)))
                        If parts.Length > 4 Then el.center = (Val(parts(4)) > 0)
                    Case "x"
                        el.x = CInt(Val(tagValue))
                    Case "y"
                        el.y = CInt(Val(tagValue))
                    Case "w"
                        el.w = CInt(Val(tagValue))
                    Case "h"
                        el.h = CInt(Val(tagValue))
                    Case "center"
                        el.center = (Val(tagValue) > 0)
                    Case "fontname"
                        el.fontName = tagValue
                    Case "fontsize"
                        el.fontSize = CInt(Val(tagValue))
                    Case "fontstyle"
                        el.fontStyle = CInt(Val(tagValue))
                    Case "lineheight"
                        If Val(tagValue) > 0 Then el.lineHeight = CInt(Val(tagValue))
                    Case "text"
                        el.texty = tagValue
                    Case "color"
                        ' Val reads each number up to the first other character, so "255]" gives 255.
                        parts = tagValue.Split(","c)
                        If parts.Length >= 4 Then
                            el.color = Color.FromArgb(Math.Max(0, Math.Min(255, CInt(Val(parts(3))))), Math.Max(0, Math.Min(255, CInt(Val(parts(0))))), Math.Max(0, Math.Min(255, CInt(Val(parts(1))))), Math.Max(0, Math.Min(255, CInt(Val(parts(2))))))
                            colorSet = True
                        End If
                    Case "image"
                        el.image = tagValue
                    Case "eventpicture"
                        el.eventPicture = CInt(Val(tagValue))
                    Case "historicalunitportrait"
                        el.historicalUnitPortrait = CInt(Val(tagValue))
                    Case "optiontitle"
                        el.optiontitle = tagValue
                    Case "optiontext"
                        el.optiontext = tagValue
                    Case "optionpp"
                        el.optionpp = CInt(Val(tagValue))
                    Case "optionevent"
                        el.optionevent = CInt(Val(tagValue))
                    Case "optiontempvar"
                        parts = tagValue.Split(","c)
                        For i = 0 To Math.Min(10, parts.Length - 1)
                            el.optiontempvar(i) = CInt(Val(parts(i)))
                        Next
                End Select
                tagStart = InStr(closeAt + Len(tagName) + 3, block, "[")
            Loop

            ' Without a colour, text is drawn black and pictures untinted (opaque white).
            If colorSet = False Then
                If el.type = DynamicType.TextField Then
                    el.color = Color.FromArgb(255, 0, 0, 0)
                Else
                    el.color = Color.FromArgb(255, 255, 255, 255)
                End If
            End If

            elementCounter += 1
            ReDim Preserve element(elementCounter)
            element(elementCounter) = el

            blockStart = InStr(blockEnd, texty, "[element]")
        Loop
    End Sub
End Class
