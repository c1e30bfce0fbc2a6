''' <summary>
''' A UDS popup (the FINALTEXT markup that the IO_Add* calls build) read into its elements. The
''' markup is a row of [element]...[/element] blocks, each holding [tag]value[/tag] pairs:
''' [type] (text, line, layout, hidden or button), [key], [value], [grayed] and [text].
''' elementCounter is the index of the last element, -1 when there is none.
''' </summary>
Public Class UDSData
    Public Structure UDSElement
        Public type As UDSType
        Public key As String
        Public value As String
        Public grayed As Integer
        Public texty As String
    End Structure

    Public element() As UDSElement
    Public elementCounter As Integer

    ''' <summary>
    ''' keepText False leaves every element's texty empty, for callers that only read the keys,
    ''' values and types.
    ''' </summary>
    Public Sub New(ByVal texty As String, ByVal keepText As Boolean)
        Dim blockStart As Integer
        Dim blockEnd As Integer
        Dim block As String
        Dim tagStart As Integer
        Dim tagEnd As Integer
        Dim closeAt As Integer
        Dim tagName As String
        Dim tagValue As String
        Dim el As UDSElement

        elementCounter = -1
        ReDim element(0)
        If IsNothing(texty) Then Exit Sub

        blockStart = InStr(texty, "[element]")
        Do While blockStart > 0
            blockEnd = InStr(blockStart, texty, "[/element]")
            If blockEnd < 1 Then blockEnd = Len(texty) + 1
            block = Mid(texty, blockStart + 9, blockEnd - blockStart - 9)

            el = New UDSElement
            el.type = UDSType.None
            el.key = ""
            el.value = ""
            el.texty = ""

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
                                el.type = UDSType.Text
                            Case "line"
                                el.type = UDSType.Line
                            Case "layout"
                                el.type = UDSType.Layout
                            Case "hidden"
                                el.type = UDSType.Hidden
                            Case "button"
                                el.type = UDSType.Button
                        End Select
                    Case "key"
                        el.key = tagValue
                    Case "value"
                        el.value = tagValue
                    Case "grayed"
                        el.grayed = CInt(Val(tagValue))
                    Case "text"
                        If keepText = True Then el.texty = tagValue
                End Select
                tagStart = InStr(closeAt + Len(tagName) + 3, block, "[")
            Loop

            elementCounter += 1
            ReDim Preserve element(elementCounter)
            element(elementCounter) = el

            blockStart = InStr(blockEnd, texty, "[element]")
        Loop
    End Sub
End Class
