' Builds the table seNewGfxVidcomObj of SeNewGfxVidcomClass objects from the .png and .jpg files
' under shadow/newgfx/vidcom, reading the graphics root and then the graphicsAlt root. A first
' phase turns each loose root file into a one-slot object. It turns each "collection-"
' subdirectory and each "#"-named file into added slots with per-slot variables, and turns every
' other subdirectory into one object named after the directory, with one slot per base or layer
' file. A second phase then reads ref_*.txt files in subdirectories and appends copies of another
' object's slots to the object for that directory, optionally giving them fresh ids. Both phases
' share seNewGfxVidcomCounter as the last used index, and the second phase finds objects by
' vidcomGroup, so it can only run after the first phase has filled the table.
Imports System.IO

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Returns at once when game.allowNewGfxVidcom is False, leaving the table and its counter
    ''' untouched. Otherwise the table is rebuilt in full each call, so the method can be run again
    ''' to pick up added or removed files.
    ''' </summary>
    Public Sub IndexNewGraphicsVidcom()

        'this sub creates "vidcomobj" objects for new gfx in the form of .png or .jpg files, either singles or collections
        If game.allowNewGfxVidcom = False Then Exit Sub

        ' Every object added below first bumps this counter and then does ReDim Preserve to
        ' counter + 1, so the array always has one slot more than the last used index. All later
        ' lookups only read indexes 0 to seNewGfxVidcomCounter.
        seNewGfxVidcomCounter = -1

        Dim tmpcounter As Integer
        Dim tmpstring As String
        Dim tmpdname As String
        Dim d As System.IO.DirectoryInfo
        Dim d2 As System.IO.DirectoryInfo
        Dim dina() As IO.DirectoryInfo
        Dim fi As System.IO.FileInfo
        Dim fia() As System.IO.FileInfo
        Dim files() As String
        ' tmpisdir is reused in two ways: as "this root could not be read" right after the
        ' directory listing, and as "skip this file" while loose and collection files are tested.
        Dim tmpisdir As Boolean
        Dim tmpint As Integer
        Dim tmpint2 As Integer
        Dim tmpvidcomobj As SeNewGfxVidcomClass
        Dim tmparray() As String
        Dim tmpstring2 As String
        Dim tmpid As Integer

        Dim tmpblockedFileName As String

        Dim tmpvidcomobj3 As SeNewGfxVidcomClass
        Dim tmpvidcom3int As Integer
        Dim tmpstring3 As String
        Dim tmpvidcom3 As SeNewGfxVidcomClass

        ' Set True for each "#" file and cleared when its first flag segment is not base or layer;
        ' once cleared, none of that file's later segments are stored.
        Dim passedvidcompart As Boolean
        Dim tmpSubarray() As String
        Dim tmpstring4 As String
        Dim tmpgroupcommand As Integer
        Dim tmpgroupvalue As Integer
        Dim tmpstring5 As String
        Dim tmparray2() As String
        Dim tmpgroupid As Integer
        Dim tmpstringgroup As String
        Dim tmpboolgroupfirst As Boolean
        Dim tmparray3() As String
        Dim tmpstring6 As String
        Dim tmpgroupdefault As Integer


        Dim tmparray4() As String
        Dim tmpstring7 As String
        Dim tmpstring8 As String
        Dim tmpstringfolder As String
        Dim tmpstringcollection As String
        ' Holds the two-part variables parsed from one ref file name; each of them is added to
        ' every slot that ref file copies into the host object.
        Dim tmplistfiles As SimpleStringList
        Dim tmplistindex As Integer
        Dim tmpblockingCollectionDir As Integer
        ' tmpbool records that the target object for the current subdirectory has already been
        ' fetched or created; it is reset once per directory, not per file.
        Dim tmpbool As Boolean
        Dim tmpbool2 As Boolean
        ' Plays the same role for plain directories that passedvidcompart plays for "#" files in
        ' collection directories.
        Dim tmptreatfileasgroup As Boolean
        ' Index of the last slot written in tmpvidcomobj3; -1 for a newly created object,
        ' otherwise it continues from the object's fileCounter.
        Dim tmpint3 As Integer
        Dim tmpJustFileName As String
        Dim tmpdefaultdircounter As Integer
        Dim tmparray5() As String
        Dim tmpstring9 As String
        Dim tmpblockedFileNameWithDirectory As String
        Dim tmpstring10 As String
        Dim tmpbool3 As Boolean
        Dim tmpstring11 As String
        Dim tmpbool4 As Boolean
        Dim tmparray6() As String
        Dim tmparray7() As String
        Dim tmpstring12 As String
        Dim tmpblockerfile As String
        Dim tmparray8() As String
        Dim tmplistint As Integer
        Dim tmpstring13 As String
        Dim tmpbool5 As Boolean
        Dim tmpstring14 As String
        Dim tmparray9() As String
        Dim tmpint4 As Integer
        Dim tmpint5 As Integer
        Dim tmpvidcom3Grouped As SeNewGfxVidcomClass
        Dim tmpvidcom3Original As SeNewGfxVidcomClass
        Dim tmpint6 As Integer
        Dim tmpint7 As Integer
        Dim tmpint8 As Integer
        Dim tmpboolean6 As Boolean
        Dim tmpint9 As Integer
        Dim tmpstring15 As String

        Dim tmpid1 As Integer
        Dim tmpboolgrouptrue As Boolean
        Dim tmpint10 As Integer
        Dim tmpboolgroup7 As Boolean
        Dim tmpid2 As Integer
        ' Last host slot before any ref file in the current directory is merged; slots above it
        ' are copies added by ref files.
        Dim tmpid_shift As Integer
        ' Last host slot before the current ref file is merged; only slots above it are renumbered
        ' or given the ref file's variables.
        Dim tmpfileCounter_shift As Integer
        Dim tmpboolgroupblockercollection As Boolean
        Dim tmpboolgroupblockerfile As Boolean
        Dim tmpint11 As Integer
        Dim tmpchar() As Char
        ' Pass 1 reads the graphics root and pass 2 reads graphicsAlt. In pass 1 every file whose
        ' full path, with "graphics\" replaced by "graphicsAlt\", also exists is skipped, so a
        ' replacement in graphicsAlt is indexed only once, by pass 2.
        For passtype As Integer = 1 To 2


retryIndexVidcom:

            Try
                ' A missing or unreadable root makes DirectoryInfo, GetDirectories or GetFiles
                ' throw. The Catch only sets tmpisdir, so that whole pass is skipped instead of
                ' aborting the method.
                If passtype = 1 Then d = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/vidcom/")
                If passtype = 2 Then d = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphicsAlt/shadow/newgfx/vidcom/")
                dina = d.GetDirectories()
                fia = d.GetFiles()
                tmpisdir = False
            Catch
                tmpisdir = True

            End Try

            If tmpisdir = False Then

                'first we go thtough files
                For Each fi In fia

                    'let us determine first if either this very file is not the "blocker" verison, 
                    'or there is an existing grouped directory with files in or the ".blocked" doesnt exist


                    tmparray = fi.Name.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
                    ' tmparray(0) is the name before the first dot: for "tree.night.png" it is
                    ' "tree". A root subdirectory of that name, compared without regard to case,
                    ' takes the file over, so the loose file is not also indexed as a single.
                    tmpisdir = False
                    For Each fd In dina
                        If String.Equals(LCase(fd.Name), LCase(tmparray(0)), StringComparison.OrdinalIgnoreCase) Then

                            'blocker directory detected, blocking us from loading this file as a single if it exitsts
                            tmpisdir = True
                            Exit For
                        End If
                    Next
                    'check if the alternative gfx is available
                    If tmpisdir = False AndAlso passtype = 1 Then
                        ' The replacement check works on the Windows-style separator in FullName.
                        ' A counterpart file in graphicsAlt wins, and pass 2 will pick it up
                        ' there.
                        If System.IO.File.Exists(fi.FullName.Replace("graphics\", "graphicsAlt\")) = True Then tmpisdir = True
                    End If
                    If tmpisdir = False Then
                        ' A sibling whose name is the image name with .jpg or .png replaced by
                        ' .blocked.txt suppresses the image: tree.png is skipped when
                        ' tree.blocked.txt exists. Names with neither extension leave
                        ' tmpblockedFileName empty, so the length test skips File.Exists. Any
                        ' exception is swallowed and leaves the file unblocked.
                        Try
                            tmpblockedFileName = ""
                            If InStr(fi.FullName, ".jpg") > 0 Then
                                tmpblockedFileName = fi.FullName.Replace(".jpg", ".blocked.txt")
                            End If
                            If InStr(fi.FullName, ".png") > 0 Then
                                tmpblockedFileName = fi.FullName.Replace(".png", ".blocked.txt")
                            End If
                            If tmpblockedFileName.Length > 1 AndAlso System.IO.File.Exists(tmpblockedFileName) = True Then
                                tmpisdir = True
                            End If

                        Catch

                        End Try
                    End If

                    'not blocked in any way, create a vidcom object for this file
                    If tmpisdir = False Then
                        ' Each unblocked loose file gets its own object with one slot at index 0.
                        ' For tree.png this means object name and vidcomGroup "tree", fileName
                        ' "shadow/newgfx/vidcom/tree.png", fileType 1, fileExt 2, fileCollection
                        ' "simple" and fileCounter 0.
                        seNewGfxVidcomCounter += 1
                        ReDim Preserve seNewGfxVidcomObj(0 To seNewGfxVidcomCounter + 1)
                        tmpint = -1
                        tmpstring = tmparray(0)
                        tmpvidcomobj = New SeNewGfxVidcomClass(tmpstring, 1)
                        tmpint += 1
                        tmpvidcomobj.fileName(tmpint) = "shadow/newgfx/vidcom/" & fi.Name
                        tmpvidcomobj.fileLabel(tmpint) = "new gfx but static " & LCase(tmparray(0))
                        tmpvidcomobj.fileType(tmpint) = 1
                        ' fileExt is 2 when the lowercase name contains "png" anywhere, else 1
                        ' when it contains "jpg". Files with neither, such as a loose .txt, still
                        ' get an object but no fileExt is assigned here.
                        If InStr(fi.Name.ToLower, "png") > 0 Then
                            tmpvidcomobj.fileExt(tmpint) = 2
                        Else
                            If InStr(fi.Name.ToLower, "jpg") > 0 Then tmpvidcomobj.fileExt(tmpint) = 1
                        End If
                        tmpvidcomobj.fileCollection(tmpint) = "simple"
                        tmpvidcomobj.fileCounter = tmpint
                        tmpvidcomobj.vidcomGroup = LCase(tmparray(0))
                        seNewGfxVidcomObj(seNewGfxVidcomCounter) = tmpvidcomobj
                    End If

                Next

                ' Every root subdirectory is scanned recursively. Directories whose lowercase name
                ' contains "collection-" add slots to objects named after their files. All other
                ' directories become one object named after the directory. tmpbool and tmpint3 are
                ' reset per directory, so those objects are looked up once per directory.
                For Each d In dina
                    'then we get path of files, lets create the .simples
                    tmpstring = d.Name.ToLower
                    ' d2 is the same directory as d, with its path rebuilt from the application
                    ' base directory and the root of the current pass.
                    If passtype = 1 Then d2 = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/vidcom/" & d.Name & "/")
                    If passtype = 2 Then d2 = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphicsAlt/shadow/newgfx/vidcom/" & d.Name & "/")
                    ' fia now holds the recursive file list of this subdirectory; the root file
                    ' list it held is no longer needed because the loose-file loop has finished.
                    fia = d2.GetFiles("*.*", SearchOption.AllDirectories)
                    tmpbool = False
                    tmpint3 = -1
                    ' The text after the first dash names the collection and must be longer than
                    ' one character: "collection-winter" gives tmpstring6 "winter", which becomes
                    ' the fileCollection of every slot added from this directory. An empty
                    ' directory falls into the Else branch, whose own fia.Length test makes it a
                    ' no-op.
                    If fia.Length > 0 And InStr(tmpstring, "collection-") >= 1 Then
                        tmparray3 = tmpstring.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
                        If tmparray3.Length > 1 Then
                            tmpstring6 = tmparray3(1)
                            If tmpstring6.Length > 1 Then
                                For Each fi In fia
                                    'let us determine first if either this very file is not the "blocker" verison, 
                                    'or there is an existing grouped directory with files in or the ".blocked" doesnt exist


                                    tmparray = fi.Name.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
                                    ' The same three skip rules as for loose files apply: a root
                                    ' subdirectory with the file's base name, a graphicsAlt
                                    ' counterpart in pass 1, or a .blocked.txt sibling. The name
                                    ' test looks at root directories in dina, not at folders
                                    ' inside this collection.
                                    tmpisdir = False
                                    'check against all vidcom files
                                    For Each fd In dina
                                        If String.Equals(LCase(fd.Name), LCase(tmparray(0)), StringComparison.OrdinalIgnoreCase) Then

                                            'blocker directory detected, blocking us from loading this file as a single if it exitsts
                                            tmpisdir = True
                                            Exit For
                                        End If
                                    Next
                                    'check if the alternative gfx is available
                                    If tmpisdir = False AndAlso passtype = 1 Then
                                        If System.IO.File.Exists(fi.FullName.Replace("graphics\", "graphicsAlt\")) = True Then tmpisdir = True
                                    End If
                                    If tmpisdir = False Then
                                        Try
                                            tmpblockedFileName = ""
                                            If InStr(fi.FullName, ".jpg") > 0 Then tmpblockedFileName = fi.FullName.Replace(".jpg", ".blocked.txt")
                                            If InStr(fi.FullName, ".png") > 0 Then tmpblockedFileName = fi.FullName.Replace(".png", ".blocked.txt")
                                            If tmpblockedFileName.Length > 1 AndAlso System.IO.File.Exists(tmpblockedFileName) = True Then
                                                tmpisdir = True
                                            End If

                                        Catch

                                        End Try
                                    End If

                                    'not blocked in any way, create a vidcom object for this file
                                    If tmpisdir = False Then
                                        ' InStr gives 0 when there is no "#" and 1 when "#" is the
                                        ' first character; in both cases the whole base name is
                                        ' the object name. A "#" at position 2 or later splits the
                                        ' name into an object name and a flag list in the Else
                                        ' branch.
                                        If InStr(tmparray(0), "#") < 2 Then
                                            tmpstring = tmparray(0)
                                            ' When GetVidcomObj returns an object for the base
                                            ' name, the file goes into the slot after its
                                            ' fileCounter; otherwise a new object is registered
                                            ' and the file takes slot 0. For example, an existing
                                            ' object with fileCounter 0 receives this file in slot
                                            ' 1.
                                            tmpvidcom3Grouped = GetVidcomObj(tmpstring)
                                            tmpvidcom3int = -1
                                            If IsNothing(tmpvidcom3Grouped) = True Then
                                                seNewGfxVidcomCounter += 1
                                                ReDim Preserve seNewGfxVidcomObj(0 To seNewGfxVidcomCounter + 1)
                                                tmpvidcom3Grouped = New SeNewGfxVidcomClass(tmpstring, 1)
                                                seNewGfxVidcomObj(seNewGfxVidcomCounter) = tmpvidcom3Grouped
                                            Else
                                                tmpvidcom3int = tmpvidcom3Grouped.fileCounter
                                            End If
                                            tmpvidcom3int += 1
                                            ' IncreaseFileCounter is only called when the target
                                            ' slot lies past fileCounter. fileCounter is then set
                                            ' to the slot index, so it ends on the last filled
                                            ' slot whether or not storage grew.
                                            If tmpvidcom3int > tmpvidcom3Grouped.fileCounter Then tmpvidcom3Grouped.IncreaseFileCounter(1)
                                            tmpvidcom3Grouped.fileName(tmpvidcom3int) = "shadow/newgfx/vidcom/" & d.Name & "/" & fi.Name
                                            tmpvidcom3Grouped.fileLabel(tmpvidcom3int) = "new gfx from grouped dir " & LCase(tmparray(0))
                                            tmpvidcom3Grouped.fileType(tmpvidcom3int) = 1
                                            If InStr(fi.Name.ToLower, "png") > 0 Then
                                                tmpvidcom3Grouped.fileExt(tmpvidcom3int) = 2
                                            Else
                                                If InStr(fi.Name.ToLower, "jpg") > 0 Then tmpvidcom3Grouped.fileExt(tmpvidcom3int) = 1
                                            End If

                                            ' Every slot from a collection directory records that
                                            ' directory's collection name, while fileType is
                                            ' always 1 here because plain collection files carry
                                            ' no base or layer flag.
                                            tmpvidcom3Grouped.fileCollection(tmpvidcom3int) = tmpstring6
                                            tmpvidcom3Grouped.fileCounter = tmpvidcom3int
                                            tmpvidcom3Grouped.vidcomGroup = LCase(tmparray(0))
                                        Else
                                            'expand functions here
                                            passedvidcompart = True
                                            ' Example: "hero#base-x-1_rak-speed-5.png" gives
                                            ' object name "hero" and flag text
                                            ' "base-x-1_rak-speed-5". That text is written back
                                            ' into tmparray(0), and so it also appears in the
                                            ' fileLabel set for the slot below.
                                            tmpbool4 = True
                                            tmpstring = tmparray(0)
                                            tmpint = InStr(tmpstring, "#")

                                            tmpstring = Left(tmparray(0), tmpint - 1)

                                            tmparray(0) = Mid(tmparray(0), tmpint + 1)

                                            If passtype = 1 Then
                                                If System.IO.File.Exists(fi.FullName.Replace("graphics\", "graphicsAlt\")) = True Then tmpbool4 = False
                                            End If


                                            ' Only image files whose flag text has at least one
                                            ' '_'-separated segment are indexed. tmparray(1) is
                                            ' the text after the first dot and supplies the
                                            ' extension test below.
                                            If tmparray.Length > 0 And tmpbool4 = True Then
                                                tmpSubarray = tmparray(0).Split(New Char() {"_"c}, StringSplitOptions.RemoveEmptyEntries)
                                                If tmpSubarray.Length > 0 And (InStr(fi.Name, ".jpg") > 0 Or InStr(fi.Name, ".png") > 0) Then

                                                    For i = 0 To tmpSubarray.Length - 1
                                                        ' Because tmpbool is reset only per directory, the
                                                        ' lookup or creation runs for the first "#" file in
                                                        ' the directory. Every later "#" file in that
                                                        ' directory is added to that same object and
                                                        ' continues from tmpint3, whatever prefix it
                                                        ' carries. A new object is sized for fia.Length
                                                        ' files.
                                                        If tmpbool = False Then
                                                            tmpvidcomobj3 = GetVidcomObj(tmpstring)
                                                            If IsNothing(tmpvidcomobj3) = True Then
                                                                seNewGfxVidcomCounter += 1
                                                                ReDim Preserve seNewGfxVidcomObj(0 To seNewGfxVidcomCounter + 1)
                                                                tmpint3 = -1
                                                                tmpvidcomobj3 = New SeNewGfxVidcomClass(tmpstring, fia.Length)
                                                                seNewGfxVidcomObj(seNewGfxVidcomCounter) = tmpvidcomobj3
                                                            Else
                                                                tmpint3 = tmpvidcomobj3.fileCounter
                                                            End If


                                                            tmpbool = True
                                                        End If
                                                        tmpstring5 = tmpSubarray(i)
                                                        tmparray4 = tmpstring5.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

                                                        ' The first segment needs at least three dash parts,
                                                        ' and the first part must be "base" (fileType 1) or
                                                        ' "layer" (fileType 2). The other two parts are not
                                                        ' read in this branch. Any other first segment
                                                        ' leaves the file unindexed and uses no slot.
                                                        If i = 0 Then
                                                            If tmparray4.Length >= 3 Then

                                                                tmpstring7 = tmparray4(0).ToLower
                                                                tmpint = -1
                                                                'now for the very many possible priority flags
                                                                If tmpstring7 = "base" Then tmpint = 1
                                                                If tmpstring7 = "layer" Then tmpint = 2


                                                                If tmpint > -1 Then
                                                                    tmpint3 += 1
                                                                    If tmpint3 > tmpvidcomobj3.fileCounter Then tmpvidcomobj3.IncreaseFileCounter(1)
                                                                    tmpvidcomobj3.fileName(tmpint3) = "shadow/newgfx/vidcom/" & d.Name & "/" & fi.Name
                                                                    tmpvidcomobj3.fileLabel(tmpint3) = "new gfx from grouped dir " & LCase(tmparray(0))
                                                                    tmpvidcomobj3.fileType(tmpint3) = tmpint
                                                                    ' The extension is taken from the text after the
                                                                    ' first dot, so "hero#base-x-1.png" gives fileExt 2.
                                                                    If InStr(tmparray(1).ToLower, "png") > 0 Then
                                                                        tmpvidcomobj3.fileExt(tmpint3) = 2
                                                                    Else
                                                                        If InStr(tmparray(1).ToLower, "jpg") > 0 Then tmpvidcomobj3.fileExt(tmpint3) = 1
                                                                    End If


                                                                    tmpvidcomobj3.fileCollection(tmpint3) = tmpstring6
                                                                    tmpvidcomobj3.fileCounter = tmpint3
                                                                Else
                                                                    passedvidcompart = False


                                                                End If
                                                            Else
                                                                passedvidcompart = False


                                                            End If


                                                        End If
                                                        ' Later segments become entries in the fileVars list
                                                        ' of the slot just written. A segment with three or
                                                        ' more dash parts is keyword-id-value: "rak-speed-5"
                                                        ' adds id "speed" with weight 5, command 86, value 1
                                                        ' and default 1.
                                                        If i >= 1 AndAlso passedvidcompart = True Then
                                                            'expanding to get more than just base/layer for collections
                                                            tmpstring7 = tmparray4(0).ToLower
                                                            If tmpstring7.Length >= 1 Then
                                                                tmpint = 1
                                                                If tmparray4.Length >= 3 Then
                                                                    tmpgroupcommand = -1
                                                                    tmpstringgroup = "SE_Data"

                                                                    tmpgroupvalue = 0
                                                                    tmpgroupdefault = 0

                                                                    tmpstring7 = tmpstring7.ToLower
                                                                    ' In the keyword table, the rak, gk, rk, crk, zk and
                                                                    ' czk families select commands 86, 156, 210, 210,
                                                                    ' 160 and 160. The plain, min and max forms give
                                                                    ' values 1, 2 and 3, and rak, crk and czk also set
                                                                    ' default 1. An unknown keyword keeps command -1
                                                                    ' with value and default 0 and is still added.
                                                                    If tmpstring7 = "rak" Then
                                                                        tmpgroupcommand = 86
                                                                        tmpgroupvalue = 1
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "minrak" Then
                                                                        tmpgroupcommand = 86
                                                                        tmpgroupvalue = 2
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "maxrak" Then
                                                                        tmpgroupcommand = 86
                                                                        tmpgroupvalue = 3
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "gk" Then
                                                                        tmpgroupcommand = 156
                                                                        tmpgroupvalue = 1
                                                                    End If
                                                                    If tmpstring7 = "mingk" Then
                                                                        tmpgroupcommand = 156
                                                                        tmpgroupvalue = 2
                                                                    End If
                                                                    If tmpstring7 = "maxgk" Then
                                                                        tmpgroupcommand = 156
                                                                        tmpgroupvalue = 3
                                                                    End If
                                                                    If tmpstring7 = "rk" Then
                                                                        tmpgroupcommand = 210
                                                                        tmpgroupvalue = 1
                                                                    End If
                                                                    If tmpstring7 = "minrk" Then
                                                                        tmpgroupcommand = 210
                                                                        tmpgroupvalue = 2
                                                                    End If
                                                                    If tmpstring7 = "maxrk" Then
                                                                        tmpgroupcommand = 210
                                                                        tmpgroupvalue = 3
                                                                    End If
                                                                    If tmpstring7 = "crk" Then
                                                                        tmpgroupcommand = 210
                                                                        tmpgroupvalue = 1
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "mincrk" Then
                                                                        tmpgroupcommand = 210
                                                                        tmpgroupvalue = 2
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "maxcrk" Then
                                                                        tmpgroupcommand = 210
                                                                        tmpgroupvalue = 3
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "zk" Then
                                                                        tmpgroupcommand = 160
                                                                        tmpgroupvalue = 1
                                                                    End If
                                                                    If tmpstring7 = "minzk" Then
                                                                        tmpgroupcommand = 160
                                                                        tmpgroupvalue = 2
                                                                    End If
                                                                    If tmpstring7 = "maxzk" Then
                                                                        tmpgroupcommand = 160
                                                                        tmpgroupvalue = 3
                                                                    End If
                                                                    If tmpstring7 = "czk" Then
                                                                        tmpgroupcommand = 160
                                                                        tmpgroupvalue = 1
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "minczk" Then
                                                                        tmpgroupcommand = 160
                                                                        tmpgroupvalue = 2
                                                                        tmpgroupdefault = 1
                                                                    End If
                                                                    If tmpstring7 = "maxczk" Then
                                                                        tmpgroupcommand = 160
                                                                        tmpgroupvalue = 3
                                                                        tmpgroupdefault = 1
                                                                    End If


                                                                    ' Val reads a leading number and yields 0 for text
                                                                    ' that does not start with one, so "rak-speed-x"
                                                                    ' stores weight 0.
                                                                    If tmparray4.Length >= 3 Then tmpint = CInt(Val(tmparray4(2)))

                                                                    ' Each slot's SimpleStringList is created only when
                                                                    ' its first variable arrives, so a slot that has
                                                                    ' just a base or layer segment keeps Nothing there.
                                                                    ' The second phase tests IsNothing before reading
                                                                    ' any list.
                                                                    If IsNothing(tmpvidcomobj3.fileVars(tmpint3)) = True Then
                                                                        tmpvidcomobj3.fileVars(tmpint3) = New SimpleStringList
                                                                    End If

                                                                    tmpvidcomobj3.fileVars(tmpint3).Add(tmparray4(1), tmpint, tmpgroupcommand, tmpgroupvalue, tmpgroupdefault, 0, 0, False, False)

                                                                Else

                                                                    'no ids, we apply a standard array
                                                                    If tmparray4.Length >= 2 Then tmpint = CInt(Val(tmparray4(1)))

                                                                    ' With one or two dash parts, the segment is a
                                                                    ' variable named by its first part, lowercased.
                                                                    ' "flip" stores weight 1 and "alpha-50" stores
                                                                    ' weight 50, with command, value and default all 0.
                                                                    If IsNothing(tmpvidcomobj3.fileVars(tmpint3)) = True Then
                                                                        tmpvidcomobj3.fileVars(tmpint3) = New SimpleStringList
                                                                    End If

                                                                    tmpvidcomobj3.fileVars(tmpint3).Add(tmpstring7, tmpint, 0, 0, 0, 0, 0, False, False)

                                                                End If
                                                            End If

                                                        End If
                                                    Next

                                                End If


                                            End If
                                        End If
                                    End If


                                Next

                            End If
                        End If
                    Else

                        ' A directory without "collection-" becomes one object named after the
                        ' lowercase directory name. Each file name is a '_'-separated list whose
                        ' first segment is type-collection-label. For example,
                        ' "base-winter-snowy_alpha-50.png" in directory tree gives object "tree"
                        ' with a fileType 1 slot in collection "winter" labelled "snowy", plus a
                        ' variable alpha with weight 50.
                        If fia.Length > 0 And InStr(tmpstring, "collection-") < 1 Then

                            'here we will add collections
                            For Each fi In fia
                                ' Here tmpbool2 is the skip flag. Only the graphicsAlt and
                                ' .blocked.txt rules apply; no root-subdirectory name test is made
                                ' in this branch.
                                tmptreatfileasgroup = True
                                tmpbool2 = True
                                tmpstring2 = fi.Name
                                tmparray = tmpstring2.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
                                'check if the alternative gfx is available
                                If passtype = 1 Then
                                    If System.IO.File.Exists(fi.FullName.Replace("graphics\", "graphicsAlt\")) = True Then tmpbool2 = False
                                End If
                                If tmpbool2 = True Then


                                    Try
                                        tmpblockedFileName = ""
                                        If InStr(fi.FullName, ".jpg") > 0 Then
                                            tmpblockedFileName = fi.FullName.Replace(".jpg", ".blocked.txt")
                                        End If
                                        If InStr(fi.FullName, ".png") > 0 Then
                                            tmpblockedFileName = fi.FullName.Replace(".png", ".blocked.txt")
                                        End If
                                        If tmpblockedFileName.Length > 1 AndAlso System.IO.File.Exists(tmpblockedFileName) = True Then
                                            tmpbool2 = False
                                        End If

                                    Catch

                                    End Try
                                End If

                                If tmparray.Length > 0 And tmpbool2 = True Then


                                    tmparray2 = tmparray(0).Split(New Char() {"_"c}, StringSplitOptions.RemoveEmptyEntries)
                                    If tmparray2.Length > 0 And (InStr(tmpstring2, ".jpg") > 0 Or InStr(tmpstring2, ".png") > 0) Then

                                        For i = 0 To tmparray2.Length - 1
                                            ' As for "#" files, the object is fetched or created
                                            ' once per directory, with tmpstring (the directory
                                            ' name) as its name and fia.Length as its size.
                                            ' tmpint3 continues from an existing object's
                                            ' fileCounter.
                                            If tmpbool = False Then
                                                tmpvidcomobj3 = GetVidcomObj(tmpstring)
                                                If IsNothing(tmpvidcomobj3) = True Then
                                                    seNewGfxVidcomCounter += 1
                                                    ReDim Preserve seNewGfxVidcomObj(0 To seNewGfxVidcomCounter + 1)
                                                    tmpint3 = -1
                                                    tmpvidcomobj3 = New SeNewGfxVidcomClass(tmpstring, fia.Length)
                                                    seNewGfxVidcomObj(seNewGfxVidcomCounter) = tmpvidcomobj3
                                                Else
                                                    tmpint3 = tmpvidcomobj3.fileCounter
                                                End If


                                                tmpbool = True
                                            End If
                                            tmpstring5 = tmparray2(i)
                                            tmparray4 = tmpstring5.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)

                                            If i = 0 Then
                                                If tmparray4.Length >= 3 Then

                                                    tmpstring7 = tmparray4(0).ToLower
                                                    tmpint = -1
                                                    'now for the very many possible priority flags
                                                    If tmpstring7 = "base" Then tmpint = 1
                                                    If tmpstring7 = "layer" Then tmpint = 2


                                                    If tmpint > -1 Then
                                                        tmpint3 += 1
                                                        If tmpint3 > tmpvidcomobj3.fileCounter Then tmpvidcomobj3.IncreaseFileCounter(1)
                                                        ' The stored path is rebuilt from this
                                                        ' subdirectory's name and the first two
                                                        ' dot-separated parts of the file name, rather than
                                                        ' taken from FullName.
                                                        tmpvidcomobj3.fileName(tmpint3) = "shadow/newgfx/vidcom/" & d2.Name & "/" & tmparray(0) & "." & tmparray(1)

                                                        ' Unlike in collection directories, the second and
                                                        ' third dash parts are used here: the third,
                                                        ' lowercased, becomes the label and the second,
                                                        ' lowercased, becomes the collection.
                                                        tmpvidcomobj3.fileLabel(tmpint3) = tmparray4(2).ToLower
                                                        tmpvidcomobj3.fileType(tmpint3) = tmpint
                                                        If InStr(tmparray(1).ToLower, "png") > 0 Then
                                                            tmpvidcomobj3.fileExt(tmpint3) = 2
                                                        Else
                                                            If InStr(tmparray(1).ToLower, "jpg") > 0 Then tmpvidcomobj3.fileExt(tmpint3) = 1
                                                        End If


                                                        tmpvidcomobj3.fileCollection(tmpint3) = tmparray4(1).ToLower
                                                        tmpvidcomobj3.fileCounter = tmpint3
                                                    Else
                                                        tmptreatfileasgroup = False


                                                    End If
                                                Else
                                                    tmptreatfileasgroup = False


                                                End If


                                            End If
                                            ' Variable segments follow the same rules as for "#"
                                            ' files: three or more parts give keyword-id-value
                                            ' with the command table below, and one or two parts
                                            ' give a plain named weight.
                                            If i >= 1 AndAlso tmptreatfileasgroup = True Then
                                                'expanding to get more than just base/layer for collections
                                                tmpstring7 = tmparray4(0).ToLower
                                                If tmpstring7.Length >= 1 Then
                                                    tmpint = 1
                                                    If tmparray4.Length >= 3 Then
                                                        tmpgroupcommand = -1
                                                        tmpstringgroup = "SE_Data"

                                                        tmpgroupvalue = 0
                                                        tmpgroupdefault = 0

                                                        tmpstring7 = tmpstring7.ToLower
                                                        If tmpstring7 = "rak" Then
                                                            tmpgroupcommand = 86
                                                            tmpgroupvalue = 1
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "minrak" Then
                                                            tmpgroupcommand = 86
                                                            tmpgroupvalue = 2
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "maxrak" Then
                                                            tmpgroupcommand = 86
                                                            tmpgroupvalue = 3
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "gk" Then
                                                            tmpgroupcommand = 156
                                                            tmpgroupvalue = 1
                                                        End If
                                                        If tmpstring7 = "mingk" Then
                                                            tmpgroupcommand = 156
                                                            tmpgroupvalue = 2
                                                        End If
                                                        If tmpstring7 = "maxgk" Then
                                                            tmpgroupcommand = 156
                                                            tmpgroupvalue = 3
                                                        End If
                                                        If tmpstring7 = "rk" Then
                                                            tmpgroupcommand = 210
                                                            tmpgroupvalue = 1
                                                        End If
                                                        If tmpstring7 = "minrk" Then
                                                            tmpgroupcommand = 210
                                                            tmpgroupvalue = 2
                                                        End If
                                                        If tmpstring7 = "maxrk" Then
                                                            tmpgroupcommand = 210
                                                            tmpgroupvalue = 3
                                                        End If
                                                        If tmpstring7 = "crk" Then
                                                            tmpgroupcommand = 210
                                                            tmpgroupvalue = 1
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "mincrk" Then
                                                            tmpgroupcommand = 210
                                                            tmpgroupvalue = 2
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "maxcrk" Then
                                                            tmpgroupcommand = 210
                                                            tmpgroupvalue = 3
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "zk" Then
                                                            tmpgroupcommand = 160
                                                            tmpgroupvalue = 1
                                                        End If
                                                        If tmpstring7 = "minzk" Then
                                                            tmpgroupcommand = 160
                                                            tmpgroupvalue = 2
                                                        End If
                                                        If tmpstring7 = "maxzk" Then
                                                            tmpgroupcommand = 160
                                                            tmpgroupvalue = 3
                                                        End If
                                                        If tmpstring7 = "czk" Then
                                                            tmpgroupcommand = 160
                                                            tmpgroupvalue = 1
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "minczk" Then
                                                            tmpgroupcommand = 160
                                                            tmpgroupvalue = 2
                                                            tmpgroupdefault = 1
                                                        End If
                                                        If tmpstring7 = "maxczk" Then
                                                            tmpgroupcommand = 160
                                                            tmpgroupvalue = 3
                                                            tmpgroupdefault = 1
                                                        End If


                                                        ' A third part that is not numeric stores weight 0,
                                                        ' because Val stops at the first non-digit.
                                                        If tmparray4.Length >= 3 Then tmpint = CInt(Val(tmparray4(2)))

                                                        If IsNothing(tmpvidcomobj3.fileVars(tmpint3)) = True Then
                                                            tmpvidcomobj3.fileVars(tmpint3) = New SimpleStringList
                                                        End If

                                                        tmpvidcomobj3.fileVars(tmpint3).Add(tmparray4(1), tmpint, tmpgroupcommand, tmpgroupvalue, tmpgroupdefault, 0, 0, False, False)

                                                    Else

                                                        'no ids, we apply a standard array
                                                        If tmparray4.Length >= 2 Then tmpint = CInt(Val(tmparray4(1)))

                                                        If IsNothing(tmpvidcomobj3.fileVars(tmpint3)) = True Then
                                                            tmpvidcomobj3.fileVars(tmpint3) = New SimpleStringList
                                                        End If

                                                        tmpvidcomobj3.fileVars(tmpint3).Add(tmpstring7, tmpint, 0, 0, 0, 0, 0, False, False)

                                                    End If
                                                End If

                                            End If
                                        Next


                                    End If
                                End If

                            Next
                            ' A new entry was written into the last slot of seNewGfxVidcomObj
                            ' when it was created.
                        End If
                    End If
                Next

                'done creating the simple objects
            End If

        Next

        'now treat them for collections'

        'read files a second time for 
        'if there is an object in that same directory with same name as fi*.* [*.* being any file], then
        'dont make a vidcom object pair from it as a single
        'get original



        For passtype As Integer = 1 To 2
' The second phase walks both roots again now that every object exists, so a ref file can point at
' an object built from either root or from any directory.
retryIndexVidcom2:

            Try
                If passtype = 1 Then d = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/vidcom/")
                If passtype = 2 Then d = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphicsAlt/shadow/newgfx/vidcom/")
                dina = d.GetDirectories()
                fia = d.GetFiles()
                tmpisdir = False
            Catch
                tmpisdir = True

            End Try

            If tmpisdir = False Then



                For Each d In dina
                    'then we get path of files, lets create the .simples
                    tmpstring = d.Name.ToLower
                    If passtype = 1 Then d2 = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphics/shadow/newgfx/vidcom/" & d.Name & "/")
                    If passtype = 2 Then d2 = New System.IO.DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory & "graphicsAlt/shadow/newgfx/vidcom/" & d.Name & "/")
                    fia = d2.GetFiles("*.*", SearchOption.AllDirectories)
                    ' The host object is the first table entry whose vidcomGroup equals the
                    ' directory name without regard to case. A directory with no matching entry
                    ' gets no ref processing.
                    If fia.Length > 0 Then

                        tmpid = -1
                        tmpvidcom3 = Nothing
                        For i = 0 To seNewGfxVidcomCounter
                            If seNewGfxVidcomObj(i).vidcomGroup.ToLower = tmpstring.ToLower Then
                                tmpvidcom3 = seNewGfxVidcomObj(i)
                                Exit For
                            End If
                        Next
                        If IsNothing(tmpvidcom3) = False Then
                            ' The host's fileCounter is captured before any ref file in this
                            ' directory appends slots, so later checks can tell original slots
                            ' from copies.
                            tmpid_shift = tmpvidcom3.fileCounter


                            For Each fi In fia
                                tmpJustFileName = fi.Name
                                If passtype = 1 Then
                                    ' In pass 1 a file with a graphicsAlt counterpart is blanked
                                    ' out, giving an empty split result, so only pass 2 handles
                                    ' that ref file.
                                    If System.IO.File.Exists(fi.FullName.Replace("graphics\", "graphicsAlt\")) = True Then tmpJustFileName = ""
                                End If

                                tmparray = tmpJustFileName.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)


                                If tmparray.Length > 0 Then

                                    ' tmparray(0) now has the file's name without extension

                                    tmparray2 = tmparray(0).Split(New Char() {"_"c}, StringSplitOptions.RemoveEmptyEntries)
                                    ' A ref file is a .txt whose name contains "ref_". For
                                    ' "ref_winter_alpha-50_fixid.txt" the segments are ref,
                                    ' winter, alpha-50 and fixid. The second segment names the
                                    ' object to copy from, two-part segments become variables for
                                    ' every copied slot, and a bare "fixid" turns on id assignment
                                    ' and renumbering.
                                    If tmparray2.Length > 0 And InStr(tmpJustFileName, ".txt") > 0 And InStr(tmpJustFileName, "ref_") > 0 Then

                                        tmplistfiles = New SimpleStringList
                                        tmpstringcollection = tmparray2(1)
                                        tmpboolgroupfirst = False
                                        For i = 0 To tmparray2.Length - 1
                                            tmpstring2 = tmparray2(i)
                                            tmparray6 = tmpstring2.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
                                            If tmparray6.Length > 1 Then
                                                If tmparray6.Length = 2 Then

                                                    ' Only segments with exactly two dash parts become
                                                    ' variables. The value is read with Val, as
                                                    ' elsewhere.
                                                    tmplistfiles.Add(tmparray6(0), CInt(Val(tmparray6(1))), 0, 0, 0, 0, 0, True, False)
                                                End If

                                            Else
                                                'check for id autofix orders

                                                If tmparray6(0).ToLower = "fixid" Then
                                                    tmpboolgroupfirst = True
                                                End If
                                            End If

                                        Next
                                        'now that we have the collection and all its files in a stringlist, let us store them with id's in our file variable

                                        If tmpstringcollection.Length > 0 Then
                                            tmpid = -1
                                            ' The referenced object is looked up by vidcomGroup in
                                            ' the same way as the host. If none matches, the ref
                                            ' file is ignored.
                                            For i = 0 To seNewGfxVidcomCounter
                                                If seNewGfxVidcomObj(i).vidcomGroup.ToLower = tmpstringcollection.ToLower Then
                                                    tmpid = i
                                                    Exit For
                                                End If
                                            Next
                                            If tmpid > -1 Then

                                                ' tmplistid collects id values seen on host and
                                                ' referenced slots plus every id handed out here,
                                                ' and new ids are only taken from numbers it does
                                                ' not report.
                                                Dim tmplistid As New SimpleList
                                                Dim tmpidhighest As Integer = 0
                                                Dim tmpidlowestfile As Integer = 0
                                                Dim tmpblockerfilefound As Boolean = False
                                                Dim tmpblockerbase As Boolean = False


                                                'check here to see if we need pre-insertion of ids
                                                If tmpboolgroupfirst = True Then
                                                    ' tmpidhighest ends as the largest positive "id"
                                                    ' over all host slots, plus one. tmpblockerbase
                                                    ' becomes True only when an original host slot of
                                                    ' fileType 1 has a fileVars list without a positive
                                                    ' id; slots whose fileVars is Nothing do not set it.
                                                    For i = 0 To tmpvidcom3.fileCounter
                                                        If IsNothing(tmpvidcom3.fileVars(i)) = False Then
                                                            If tmpvidcom3.fileVars(i).FindWeightById("id") > 0 Then
                                                                tmpint9 = tmpvidcom3.fileVars(i).FindWeightById("id")
                                                                If tmpint9 > tmpidhighest Then tmpidhighest = tmpint9
                                                            Else
                                                                If tmpvidcom3.fileType(i) = 1 And i <= tmpid_shift Then tmpblockerbase = True
                                                            End If
                                                        End If
                                                    Next
                                                    tmpidhighest += 1
                                                    ' Every original host slot without a positive id or
                                                    ' wid gets the same new number: a base slot receives
                                                    ' it as id, and a layer slot receives it as wid only
                                                    ' when tmpblockerbase is set. Example: slot 0 base
                                                    ' with id 3 and slot 1 base with no list give
                                                    ' tmpidhighest 4, so slot 1 gets id 4.
                                                    For i = 0 To tmpid_shift
                                                        tmpboolean6 = False
                                                        If IsNothing(tmpvidcom3.fileVars(i)) = False Then
                                                            tmpint9 = tmpvidcom3.fileVars(i).FindWeightById("id")
                                                            tmpint10 = tmpvidcom3.fileVars(i).FindWeightById("wid")
                                                            If tmpint9 > 0 Or tmpint10 > 0 Then
                                                                tmpboolean6 = True
                                                                tmplistid.Add(tmpint9, 1, 0, 0, 0, 0, 0, True, False)
                                                            End If
                                                        End If
                                                        If tmpboolean6 = False Then
                                                            If IsNothing(tmpvidcom3.fileVars(i)) = True Then tmpvidcom3.fileVars(i) = New SimpleStringList
                                                            If tmpvidcom3.fileType(i) = 1 Then
                                                                tmpvidcom3.fileVars(i).Add("id", tmpidhighest, 0, 0, 0, 0, 0, True, False)
                                                            ElseIf tmpvidcom3.fileType(i) = 2 And tmpblockerbase = True Then
                                                                tmpvidcom3.fileVars(i).Add("wid", tmpidhighest, 0, 0, 0, 0, 0, True, False)
                                                            End If

                                                            tmplistid.Add(tmpidhighest, 1, 0, 0, 0, 0, 0, True, False)
                                                        End If

                                                    Next

                                                    ' The referenced object's positive ids are recorded
                                                    ' as well. tmpblockerfilefound becomes True if that
                                                    ' object has any fileType 1 slot, and it decides
                                                    ' later whether copied layer slots without ids
                                                    ' receive a wid.
                                                    For i = 0 To seNewGfxVidcomObj(tmpid).fileCounter
                                                        If IsNothing(seNewGfxVidcomObj(tmpid).fileVars(i)) = False Then
                                                            tmpint9 = seNewGfxVidcomObj(tmpid).fileVars(i).FindWeightById("id")
                                                            If tmpint9 > 0 Then
                                                                tmplistid.Add(tmpint9, 1, 0, 0, 0, 0, 0, True, False)
                                                            End If
                                                        End If
                                                        If seNewGfxVidcomObj(tmpid).fileType(i) = 1 Then
                                                            tmpblockerfilefound = True
                                                        End If
                                                    Next


                                                    ' tmpidlowestfile is the first number above
                                                    ' tmpidhighest that FindWeight does not report as
                                                    ' present in tmplistid. Continuing the example, a
                                                    ' list holding 3 and 4 gives 5. It becomes the id
                                                    ' for copied slots that have none.
                                                    tmpidlowestfile = tmpidhighest + 1
                                                    Do While tmplistid.FindWeight(tmpidlowestfile, -1, -1, -1, -1, -1) > 0
                                                        tmpidlowestfile += 1
                                                    Loop
                                                    tmplistid.Add(tmpidlowestfile, 1, 0, 0, 0, 0, 0, True, False)
                                                End If

                                                ' The first copy of this ref file lands at
                                                ' tmpfileCounter_shift + 1. This equals tmpid_shift
                                                ' only for the first ref file merged in the
                                                ' directory.
                                                tmpfileCounter_shift = tmpvidcom3.fileCounter
                                                For i = 0 To seNewGfxVidcomObj(tmpid).fileCounter
                                                    ' Each referenced slot is appended after the host's
                                                    ' last slot, and the copy is written at fileCounter
                                                    ' as it stands after IncreaseFileCounter.
                                                    ' Collection, extension, label, name and type are
                                                    ' assigned directly, and fileVars is taken through
                                                    ' Clone.
                                                    tmpvidcom3.IncreaseFileCounter(1)
                                                    tmpvidcom3.fileCollection(tmpvidcom3.fileCounter) = seNewGfxVidcomObj(tmpid).fileCollection(i)
                                                    tmpvidcom3.fileExt(tmpvidcom3.fileCounter) = seNewGfxVidcomObj(tmpid).fileExt(i)
                                                    tmpvidcom3.fileLabel(tmpvidcom3.fileCounter) = seNewGfxVidcomObj(tmpid).fileLabel(i)
                                                    tmpvidcom3.fileName(tmpvidcom3.fileCounter) = seNewGfxVidcomObj(tmpid).fileName(i)
                                                    tmpvidcom3.fileType(tmpvidcom3.fileCounter) = seNewGfxVidcomObj(tmpid).fileType(i)
                                                    If IsNothing(seNewGfxVidcomObj(tmpid).fileVars(i)) = False Then
                                                        tmpvidcom3.fileVars(tmpvidcom3.fileCounter) = seNewGfxVidcomObj(tmpid).fileVars(i).Clone
                                                    End If
                                                    'true solution im +1ing them
                                                    If tmpboolgroupfirst = True Then
                                                        tmpboolgroup7 = False
                                                        If IsNothing(tmpvidcom3.fileVars(tmpvidcom3.fileCounter)) = False AndAlso (tmpvidcom3.fileVars(tmpvidcom3.fileCounter).FindWeightById("id") > 0 Or tmpvidcom3.fileVars(tmpvidcom3.fileCounter).FindWeightById("wid") > 0) Then
                                                            tmpboolgroup7 = True

                                                        End If
                                                        If tmpboolgroup7 = False Then
                                                            If IsNothing(tmpvidcom3.fileVars(tmpvidcom3.fileCounter)) = True Then tmpvidcom3.fileVars(tmpvidcom3.fileCounter) = New SimpleStringList
                                                            If tmpvidcom3.fileType(tmpvidcom3.fileCounter) = 1 Then
                                                                tmpvidcom3.fileVars(tmpvidcom3.fileCounter).Add("id", tmpidlowestfile, 0, 0, 0, 0, 0, True, False)
                                                            ElseIf tmpvidcom3.fileType(tmpvidcom3.fileCounter) = 2 And tmpblockerfilefound = True Then
                                                                tmpvidcom3.fileVars(tmpvidcom3.fileCounter).Add("wid", tmpidlowestfile, 0, 0, 0, 0, 0, True, False)
                                                            End If

                                                        End If

                                                    End If
                                                Next

                                                'renumbering ids for vids making it up
                                                If tmpboolgroupfirst = True Then

                                                    ' A copied id that equals the id of any host slot up
                                                    ' to tmpfileCounter_shift is moved to the next
                                                    ' number not in tmplistid. Every id, wid and exid
                                                    ' holding the old value across this ref file's
                                                    ' copies is rewritten together, so copies that
                                                    ' shared an id still share the new one. Example: a
                                                    ' copy with id 3 clashes with host id 3 while 5 is
                                                    ' taken, so it becomes 6.
                                                    For i = tmpfileCounter_shift + 1 To tmpvidcom3.fileCounter
                                                        If IsNothing(tmpvidcom3.fileVars(i)) = False Then
                                                            tmpint9 = tmpvidcom3.fileVars(i).FindWeightById("id")
                                                            If tmpint9 > 0 Then

                                                                tmpboolgrouptrue = False
                                                                For i2 = 0 To tmpfileCounter_shift
                                                                    If IsNothing(tmpvidcom3.fileVars(i2)) = False Then
                                                                        tmpint10 = tmpvidcom3.fileVars(i2).FindWeightById("id")
                                                                        If tmpint10 = tmpint9 Then
                                                                            tmpboolgrouptrue = True
                                                                        End If
                                                                    End If

                                                                Next
                                                                If tmpboolgrouptrue = True Then

                                                                    tmpidlowestfile += 1
                                                                    Do While tmplistid.FindWeight(tmpidlowestfile, -1, -1, -1, -1, -1) > 0
                                                                        tmpidlowestfile += 1
                                                                    Loop
                                                                    tmplistid.Add(tmpidlowestfile, 1, 0, 0, 0, 0, 0, True, False)
                                                                    For i2 = tmpfileCounter_shift + 1 To tmpvidcom3.fileCounter
                                                                        If IsNothing(tmpvidcom3.fileVars(i2)) = False Then
                                                                            For i3 = 0 To tmpvidcom3.fileVars(i2).Counter
                                                                                If tmpvidcom3.fileVars(i2).Id(i3).ToLower = "id" Then
                                                                                    If tmpvidcom3.fileVars(i2).Weight(i3) = tmpint9 Then

                                                                                        tmpvidcom3.fileVars(i2).Weight(i3) = tmpidlowestfile

                                                                                    End If
                                                                                End If


                                                                                If tmpvidcom3.fileVars(i2).Id(i3).ToLower = "wid" Then
                                                                                    If tmpvidcom3.fileVars(i2).Weight(i3) = tmpint9 Then

                                                                                        tmpvidcom3.fileVars(i2).Weight(i3) = tmpidlowestfile

                                                                                    End If
                                                                                End If
                                                                                If tmpvidcom3.fileVars(i2).Id(i3).ToLower = "exid" Then
                                                                                    If tmpvidcom3.fileVars(i2).Weight(i3) = tmpint9 Then

                                                                                        tmpvidcom3.fileVars(i2).Weight(i3) = tmpidlowestfile

                                                                                    End If
                                                                                End If
                                                                            Next
                                                                        End If
                                                                    Next
                                                                End If
                                                            End If

                                                        End If
                                                    Next
                                                End If

                                                'adding individual file variables
                                                For i = tmpfileCounter_shift + 1 To tmpvidcom3.fileCounter
                                                    ' Every two-part variable from the ref file name,
                                                    ' such as alpha-50, is added to each slot this ref
                                                    ' file appended, and a fileVars list is created
                                                    ' where needed. Without fixid this is the only
                                                    ' change made to the copies. An empty list (Counter
                                                    ' -1) adds nothing.
                                                    If tmplistfiles.Counter > -1 Then
                                                        For i2 = 0 To tmplistfiles.Counter
                                                            If IsNothing(tmpvidcom3.fileVars(i)) = True Then tmpvidcom3.fileVars(i) = New SimpleStringList
                                                            tmpstring10 = tmplistfiles.Id(i2)
                                                            tmpint11 = tmplistfiles.Weight(i2)
                                                            tmpvidcom3.fileVars(i).Add(tmpstring10, tmpint11, 0, 0, 0, 0, 0, True, False)

                                                        Next
                                                    End If
                                                Next

                                            End If
                                        End If

                                    End If
                                End If
                            Next
                        End If

                    End If


                Next
            End If
        Next


    End Sub

End Class
