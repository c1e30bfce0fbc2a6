' Builds interface elements (pictures, temporary pictures, matrices, spacers and buttons) by
' handing their settings to the SE_IO library. Nearly every method first gets a stringlist id from
' CheckStringlistID with the same fixed arguments. It then writes each setting as a named key
' through ExecKey, and only afterwards calls ExecCallFunctionByLibrary with just a function name
' and zero or empty arguments. So an element's data reaches the library only through the keys
' written before that call. The many overloads differ in which keys take caller values and which
' get fixed defaults, such as zero offsets, event -1 or opaque white color. IO_AddSpacer is the
' one method that writes no keys.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds a picture tied to a unit. The unit number goes into VALUE, while EVENTPIC, H and all
    ''' four offsets are fixed at 0 and EVENT at -1. Unlike the event-picture overloads, it writes
    ''' neither COLOR nor SUBTYPE.
    ''' </summary>
    Public Sub IO_AddUnitPic(x As Integer, y As Integer, w As Integer, unitnr As Integer, Optional clickable As Boolean = False)
        Dim s As Integer
        ' Each element method requests the id with the same arguments ("SE_IO", 158, 0, 0), so
        ' every ExecKey below targets that id before the library call reads it.
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(0), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "VALUE", CStr(unitnr), "", "")
        ExecKey(s, "EVENTPIC", CStr(0), "", "")
        ExecKey(s, "MOUSEOVER", "", "", "")
        ExecKey(s, "EVENT", CStr(-1), "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ' A clickable unit picture carries the key HARD_SELECTUNIT. Otherwise KEY is still
        ' written, but as an empty string.
        If clickable Then
            ExecKey(s, "KEY", "HARD_SELECTUNIT", "", "")
        Else
            ExecKey(s, "KEY", "", "", "")
        End If

        ' Must stay after all ExecKey calls: it passes no element data itself (0, 0 and an empty
        ' string), so the keys are its only input.
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Simplest event picture: only position, size and picture number come from the caller. EVENT
    ''' and VALUE are -1, the four offsets and SUBTYPE are 0, and COLOR is opaque white. KEY is not
    ''' written here.
    ''' </summary>
    Public Sub IO_AddEventPic(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ' EVENT is fixed at -1 here, whereas the overloads taking teventNr pass the caller's event
        ' number.
        ExecKey(s, "EVENT", CStr(-1), "", "")
        ExecKey(s, "MOUSEOVER", "", "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(-1), "", "")
        ' COLOR is a comma-joined R,G,B,A string; four 255s give "255,255,255,255".
        ExecKey(s, "COLOR", CStr(255) + "," + CStr(255) + "," + CStr(255) + "," + CStr(255), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(0), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub
    ''' <summary>
    ''' Same defaults as the five-argument IO_AddEventPic, except that OX, OY and OW come from tOX,
    ''' tOY and tOW. OH stays 0.
    ''' </summary>
    Public Sub IO_AddEventPicOX(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tOX As Integer, tOY As Integer, tOW As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(-1), "", "")
        ExecKey(s, "MOUSEOVER", "", "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(-1), "", "")
        ExecKey(s, "COLOR", CStr(255) + "," + CStr(255) + "," + CStr(255) + "," + CStr(255), "", "")
        ExecKey(s, "OX", CStr(tOX), "", "")
        ExecKey(s, "OY", CStr(tOY), "", "")
        ExecKey(s, "OW", CStr(tOW), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(0), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub
    ''' <summary>
    ''' Extends IO_AddEventPicOX by also taking OH from tOH, so all four offset keys are set by the
    ''' caller.
    ''' </summary>
    Public Sub IO_AddEventPicOXOY(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tOX As Integer, tOY As Integer, tOW As Integer, tOH As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(-1), "", "")
        ExecKey(s, "MOUSEOVER", "", "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(-1), "", "")
        ExecKey(s, "COLOR", CStr(255) + "," + CStr(255) + "," + CStr(255) + "," + CStr(255), "", "")
        ExecKey(s, "OX", CStr(tOX), "", "")
        ExecKey(s, "OY", CStr(tOY), "", "")
        ExecKey(s, "OW", CStr(tOW), "", "")
        ExecKey(s, "OH", CStr(tOH), "", "")
        ExecKey(s, "SUBTYPE", CStr(0), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Event picture with a mouse-over text and an event number. Offsets and SUBTYPE stay 0, VALUE
    ''' is -1, the color is opaque white, and KEY is not written.
    ''' </summary>
    Public Sub IO_AddEventPic(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tmouseOver As String, teventNr As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(0), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(-1), "", "")
        ExecKey(s, "COLOR", CStr(255) + "," + CStr(255) + "," + CStr(255) + "," + CStr(255), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' As the previous overload, but COLOR is built from the four channel arguments in the order
    ''' given. For example, red 200, green 100, blue 0 and alpha 128 give "200,100,0,128".
    ''' </summary>
    Public Sub IO_AddEventPic(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tmouseOver As String, teventNr As Integer, red As Integer, green As Integer, blue As Integer, alpha As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(0), "", "")
        ExecKey(s, "COLOR", CStr(red) + "," + CStr(green) + "," + CStr(blue) + "," + CStr(alpha), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(-1), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Adds KEY and VALUE from tkey and tvalue on top of the colored overload. SUBTYPE is still
    ''' fixed at 0.
    ''' </summary>
    Public Sub IO_AddEventPic(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tmouseOver As String, teventNr As Integer, tkey As String, tvalue As Integer, red As Integer, green As Integer, blue As Integer, alpha As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(0), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "KEY", tkey, "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(tvalue), "", "")
        ExecKey(s, "COLOR", CStr(red) + "," + CStr(green) + "," + CStr(blue) + "," + CStr(alpha), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub
    ''' <summary>
    ''' Identical to the thirteen-parameter overload except that SUBTYPE comes from subtype. Because
    ''' it has fourteen parameters, a call with a trailing subtype after the color channels resolves
    ''' here.
    ''' </summary>
    Public Sub IO_AddEventPic(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tmouseOver As String, teventNr As Integer, tkey As String, tvalue As Integer, red As Integer, green As Integer, blue As Integer, alpha As Integer, subtype As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(subtype), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "KEY", tkey, "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(tvalue), "", "")
        ExecKey(s, "COLOR", CStr(red) + "," + CStr(green) + "," + CStr(blue) + "," + CStr(alpha), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Key/value overload with the default opaque-white color. subType is optional, so a
    ''' nine-argument call writes SUBTYPE 0, the same as passing 0 explicitly.
    ''' </summary>
    Public Sub IO_AddEventPic(x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tmouseOver As String, teventNr As Integer, tkey As String, tvalue As Integer, Optional subType As Integer = 0)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "SUBTYPE", CStr(subType), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "KEY", tkey, "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(tvalue), "", "")
        ExecKey(s, "COLOR", CStr(255) + "," + CStr(255) + "," + CStr(255) + "," + CStr(255), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Same as the previous overload, but OX, OY, OW and OH come from orect's X, Y, Width and
    ''' Height. For example, a rectangle at (16, 32) of size 64 by 48 writes 16, 32, 64 and 48. The
    ''' leading Rectangle argument is what separates this overload from the integer-only ones.
    ''' </summary>
    Public Sub IO_AddEventPic(orect As Rectangle, x As Integer, y As Integer, w As Integer, h As Integer, eventpic As Integer, tmouseOver As String, teventNr As Integer, tkey As String, tvalue As Integer, Optional subType As Integer = 0)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(orect.X), "", "")
        ExecKey(s, "OY", CStr(orect.Y), "", "")
        ExecKey(s, "OW", CStr(orect.Width), "", "")
        ExecKey(s, "OH", CStr(orect.Height), "", "")
        ExecKey(s, "SUBTYPE", CStr(subType), "", "")
        ExecKey(s, "EVENTPIC", CStr(eventpic), "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "KEY", tkey, "", "")
        ExecKey(s, "TEMPPIC", "", "", "")
        ExecKey(s, "VALUE", CStr(tvalue), "", "")
        ExecKey(s, "COLOR", CStr(255) + "," + CStr(255) + "," + CStr(255) + "," + CStr(255), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Temporary pictures name an image by filename in TEMPPIC and go to AddTemporaryPicture
    ''' instead of AddPicture. They write ROTATION, but this overload writes no EVENTPIC, VALUE,
    ''' SUBTYPE or KEY, and EVENT is -1.
    ''' </summary>
    Public Sub IO_AddTemporaryPic(x As Integer, y As Integer, w As Integer, h As Integer, filename As String, tcolor As Color, Optional trotation As Integer = 0)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ' Channels are read from the Color structure in R, G, B, A order, so Color.FromArgb(128,
        ' 255, 0, 0) becomes "255,0,0,128".
        ExecKey(s, "COLOR", CStr(tcolor.R) + "," + CStr(tcolor.G) + "," + CStr(tcolor.B) + "," + CStr(tcolor.A), "", "")
        ExecKey(s, "ROTATION", CStr(trotation), "", "")
        ExecKey(s, "TEMPPIC", filename, "", "")
        ExecKey(s, "EVENT", CStr(-1), "", "")
        ExecKey(s, "MOUSEOVER", "", "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddTemporaryPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Interactive temporary picture: mouse-over text, event number, KEY and VALUE come from the
    ''' caller. Rotation is required here, unlike in the shorter overload where it is optional.
    ''' </summary>
    Public Sub IO_AddTemporaryPic(x As Integer, y As Integer, w As Integer, h As Integer, filename As String, tcolor As Color, trotation As Integer, tmouseOver As String, teventNr As Integer, tkey As String, tvalue As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(0), "", "")
        ExecKey(s, "OY", CStr(0), "", "")
        ExecKey(s, "OW", CStr(0), "", "")
        ExecKey(s, "OH", CStr(0), "", "")
        ExecKey(s, "COLOR", CStr(tcolor.R) + "," + CStr(tcolor.G) + "," + CStr(tcolor.B) + "," + CStr(tcolor.A), "", "")
        ExecKey(s, "ROTATION", CStr(trotation), "", "")
        ExecKey(s, "TEMPPIC", filename, "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "KEY", tkey, "", "")
        ExecKey(s, "VALUE", CStr(tvalue), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddTemporaryPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Rectangle-taking variant of the interactive temporary picture, with offsets from oRect's X,
    ''' Y, Width and Height. It has its own name rather than being another overload, so callers must
    ''' call it explicitly.
    ''' </summary>
    Public Sub IO_AddTemporaryPicRect(oRect As Rectangle, x As Integer, y As Integer, w As Integer, h As Integer, filename As String, tcolor As Color, trotation As Integer, tmouseOver As String, teventNr As Integer, tkey As String, tvalue As Integer)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(h), "", "")
        ExecKey(s, "OX", CStr(oRect.X), "", "")
        ExecKey(s, "OY", CStr(oRect.Y), "", "")
        ExecKey(s, "OW", CStr(oRect.Width), "", "")
        ExecKey(s, "OH", CStr(oRect.Height), "", "")
        ExecKey(s, "COLOR", CStr(tcolor.R) + "," + CStr(tcolor.G) + "," + CStr(tcolor.B) + "," + CStr(tcolor.A), "", "")
        ExecKey(s, "ROTATION", CStr(trotation), "", "")
        ExecKey(s, "TEMPPIC", filename, "", "")
        ExecKey(s, "EVENT", CStr(teventNr), "", "")
        ExecKey(s, "MOUSEOVER", tmouseOver, "", "")
        ExecKey(s, "KEY", tkey, "", "")
        ExecKey(s, "VALUE", CStr(tvalue), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddTemporaryPicture", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Writes no keys and fetches no stringlist id. The library's AddSpacer is called with only its
    ''' name.
    ''' </summary>
    Public Sub IO_AddSpacer()
        ExecCallFunctionByLibrary("SE_IO", "AddSpacer", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Matrix elements carry only X, Y, COLUMNS and the MATRIX string. No size, offset, color or
    ''' event keys are written.
    ''' </summary>
    Public Sub IO_AddMatrix(x As Integer, y As Integer, columns As Integer, matrix As String)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "COLUMNS", CStr(columns), "", "")
        ExecKey(s, "MATRIX", matrix, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddMatrix", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Writes the same four keys as IO_AddMatrix and differs only in calling AddGfxMatrix.
    ''' </summary>
    Public Sub IO_AddGfxMatrix(x As Integer, y As Integer, columns As Integer, matrix As String)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "COLUMNS", CStr(columns), "", "")
        ExecKey(s, "MATRIX", matrix, "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddGfxMatrix", 0, 0, "")
    End Sub

    ''' <summary>
    ''' Buttons send their label as TEXT and go to AddButton. grayed is an Integer written as-is,
    ''' and SUBTYPE defaults to 0 when omitted. No COLOR or offset keys are written.
    ''' </summary>
    Public Sub IO_AddButton(text As String, x As Integer, y As Integer, w As Integer, key As String, value As Integer, grayed As Integer, mouseOver As String, eventNr As Integer, Optional subType As Integer = 0)
        Dim s As Integer
        s = CheckStringlistID("SE_IO", 158, 0, 0)
        ExecKey(s, "TEXT", text, "", "")
        ExecKey(s, "X", CStr(x), "", "")
        ExecKey(s, "Y", CStr(y), "", "")
        ExecKey(s, "W", CStr(w), "", "")
        ExecKey(s, "H", CStr(w), "", "")
        ExecKey(s, "KEY", key, "", "")
        ExecKey(s, "VALUE", CStr(value), "", "")
        ExecKey(s, "EVENT", CStr(eventNr), "", "")
        ExecKey(s, "GRAYED", CStr(grayed), "", "")
        ExecKey(s, "MOUSEOVER", mouseOver, "", "")
        ExecKey(s, "SUBTYPE", CStr(subType), "", "")
        ExecCallFunctionByLibrary("SE_IO", "AddButton", 0, 0, "")
    End Sub
End Class
