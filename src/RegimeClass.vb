Imports System.Runtime.Serialization

''' <summary>
''' A side in the game: relations, research, regime slots, hand of action cards, messages,
''' statistics per SF type and item type (second index the round), AI memory and the per-map
''' AI and history layers (index = map number).
''' </summary>
<Serializable()> Public Class RegimeClass
    Implements ISerializable

    ''' <summary>
    ''' Starts at -1 and is written and read back under the key id like every other saved field.
    ''' </summary>
    Public id As Integer = -1
    ''' <summary>
    ''' The constructor gives each new regime its own LibIdClass object, and the serializing
    ''' constructor restores the saved one instead.
    ''' </summary>
    Public libId As LibIdClass
    Public Name As String = "Default Regime"
    Public People As Integer = 0
    Public AI As Boolean = False
    Public Sleep As Boolean = False
    Public minimumDataUsage As Boolean = False
    Public UberRegime As Integer = -1
    ''' <summary>
    ''' One relation per regime, indexed by regime number, including this regime's own slot. The
    ''' constructor sizes it to regimeCounter, and AddRegime and Removeregime grow and shrink it
    ''' together with RegimeOffer, so both arrays keep the same length.
    ''' </summary>
    Public RegimeRel(0) As Integer
    Public RegimeOffer(0) As Integer
    Public DipBlock As Boolean = False
    Public hideFromList As Boolean = False
    Public PbemPlayer As Integer = 0
    Public PassWord As String = ""
    Public RandomCode As Integer = 0
    Public FirstRound As Integer = 0
    Public Version As Integer = 0
    Public subVersion As String = ""
    Public LastVersion As Integer = 0
    Public ResPts As Integer = 0
    ''' <summary>
    ''' One flag per research field, indexed by field number. The constructor, AddResField and
    ''' RemoveResField resize it.
    ''' </summary>
    Public ResField(0) As Boolean
    ''' <summary>
    ''' Fixed at 500 slots, 0 to 499, and no method here resizes it. The three Temp slot arrays
    ''' below have the same size.
    ''' </summary>
    Public RegimeSlot(499) As Integer
    Public ProdBonus As Integer = 100
    Public BaseMorale As Integer = 100
    Public FerryEffectivity As Integer = 100
    Public OfficerPool As Integer = -1
    Public HQName As String = ""
    Public HQNumber As Integer = 0
    Public UnitName As String = ""
    Public UnitNumber As Integer = 0
    Public Red As Integer = 0
    Public Green As Integer = 0
    Public Blue As Integer = 0
    Public Red2 As Integer = 0
    Public Green2 As Integer = 0
    Public Blue2 As Integer = 0
    Public Red3 As Integer = 0
    Public Green3 As Integer = 0
    Public Blue3 As Integer = 0
    Public Red4 As Integer = 0
    Public Green4 As Integer = 0
    Public Blue4 As Integer = 0
    Public Mirror As Boolean = False
    Public HQSpriteOverrule As Boolean = False
    Public ExtraGraphicUse As Integer = -1
    Public newGfxVidcom As Boolean = False
    Public UseAlternateActionCardPics As Boolean = False
    ''' <summary>
    ''' Every sprite file name starts with the same path, and LoadSprites loads each one through
    ''' LoadOne.
    ''' </summary>
    Public HQSpriteFileName As String = "systemgraphics/trans.bmp"
    Public HQSpriteFileName2 As String = "systemgraphics/trans.bmp"
    Public BannerSpriteFileName As String = "systemgraphics/trans.bmp"
    Public BannerSpriteFileName2 As String = "systemgraphics/trans.bmp"
    Public RoundelSpriteName As String = "systemgraphics/trans.bmp"
    Public RoundelSpriteName2 As String = "systemgraphics/trans.bmp"
    Public SymbolSpriteName As String = "systemgraphics/trans.bmp"
    ''' <summary>
    ''' -1 means an empty hand. ActionCard can hold more slots than the hand, because
    ''' RemoveActionCard shifts cards without shrinking the array, so only indexes 0 to
    ''' ActionCardCounter are cards.
    ''' </summary>
    Public ActionCardCounter As Integer = -1
    Public ActionCard(0) As Integer
    ''' <summary>
    ''' History entries are indexes 0 to ActionCardHistoryCounter of ActionCardHistory and
    ''' ActionCardHistoryRound, and AddActionCardHistory grows both arrays together.
    ''' </summary>
    Public ActionCardHistoryCounter As Integer = -1
    Public ActionCardHistory(0) As Integer
    Public ActionCardHistoryRound(0) As Integer
    ''' <summary>
    ''' Starts at -1, with one slot in each Mess and Mes array. The counter and each array are saved
    ''' under their own keys.
    ''' </summary>
    Public MessCounter As Integer = -1
    Public MessString(0) As String
    Public MessWav(0) As String
    Public MessFrontPic(0) As Integer
    Public MessBackPic(0) As Integer
    Public MesStyle(0) As Integer
    Public MesNote(0) As String
    Public MesNote2(0) As String
    Public MesGroup(0) As Integer
    Public MesName(0) As String
    Public MesChosen(0) As Integer
    Public MesHideFromStart(0) As Boolean
    Public MesHideFromTab(0) As Boolean
    ''' <summary>
    ''' First index is the SF type (0 to data.SFTypeCounter) and second index is the round (0 to
    ''' data.Round + 1), as sized by the constructor. SLoss and SPresent have the same shape.
    ''' </summary>
    Public SKills(0, 0) As Integer
    Public SLoss(0, 0) As Integer
    Public SPresent(0, 0) As Integer
    ''' <summary>
    ''' Has the same round columns as SKills, but the first index runs over item types.
    ''' </summary>
    Public SProd(0, 0) As Integer
    Public SASKilled(0) As Integer
    Public SASProdLost(0) As Integer
    Public SASSupplyLost As Integer = 0
    Public SASSupplyKilled As Integer = 0
    ''' <summary>
    ''' Three rows by round. The constructor keeps the three rows and resizes only the round index.
    ''' </summary>
    Public ExtraStat(2, 0) As Integer
    Public TempPPIncrease As Integer = 0
    ''' <summary>
    ''' Has 500 slots like RegimeSlot. Unlike the sprite numbers and bitmaps, these Temp arrays are
    ''' saved.
    ''' </summary>
    Public TempRegimeSlotPredict(499) As Integer
    Public LastTempRegimeSlotPredict(499) As Integer
    Public TempRegimeSlotIncrease(499) As Integer
    ''' <summary>
    ''' The constructor leaves this at its declared 1 by 1 by 7 shape, so the last index runs 0 to
    ''' 6.
    ''' </summary>
    Public LisPoints(0, 0, 6) As Integer
    Public AIHelpCombat As Integer = 0
    Public AIHelpMove As Integer = 0
    Public AIHelpStrategic As Integer = 0
    ''' <summary>
    ''' A Single, so it is written with AddValue and read back with GetSingle. It starts at 1.
    ''' </summary>
    Public AIConservative As Single = 1
    Public AIStance As Integer = 0
    ''' <summary>
    ''' -1 with one-slot arrays means there are no AI groups yet.
    ''' </summary>
    Public AIGroupCounter As Integer = -1
    Public AIGroupType(0) As Integer
    Public AIGroupName(0) As String
    Public AIGroupHis(0) As Integer
    Public AIGroupLastAttack(0) As Integer
    Public AIGroupLastDefend(0) As Integer
    Public AIGroupLastFollowUp(0) As Integer
    Public AIGroupLastFallBack(0) As Integer
    Public AICorpsTopGroup(0) As Integer
    ''' <summary>
    ''' Per-map layers indexed by map number. The constructor and AddMap create AIVP, AIPower and
    ''' the five History layers. AIDefense, OldAINarrow, Trafic and Trafic2 get a slot per map but
    ''' stay Nothing until something assigns them.
    ''' </summary>
    Public AIVP(0) As MapMatrix2
    Public AIPower(0) As MapMatrix2
    Public AIDefense(0) As MapMatrix2
    Public OldAINarrow(0) As MapMatrix2
    Public Trafic(0) As MapMatrix2
    Public Trafic2(0) As MapMatrix2
    ''' <summary>
    ''' Has no initializer, so it is Nothing until assigned. It is still written and read, possibly
    ''' as Nothing.
    ''' </summary>
    Public sandAI As SandAIClass
    ''' <summary>
    ''' -1 means no history steps, and HistoryStep starts with one empty slot.
    ''' </summary>
    Public HistoryStepCounter As Integer = -1
    Public HistoryStep(0) As HistoryStepClass
    Public HistoryForce(0) As MapMatrix2
    Public HistorySFType(0) As MapMatrix2
    Public HistoryOwner(0) As MapMatrix2
    Public HistoryHis(0) As MapMatrix2
    Public HistoryDepth(0) As MapMatrix2
    Public LoadTransferUnit As Boolean = False
    Public LoadTransferHistorical As Boolean = False
    Public LoadResearchTransfer As Boolean = False
    Public LoadAreaSlot As Integer = -1
    Public LoadPerHex As Integer = 0

    ' Not saved: sprite numbers (rebuilt by LoadSprites), the selection flag of the regime list
    ' and the cached counter bitmaps (rebuilt by the DoTempCounter methods when next drawn).
    Public HQSpriteNr As Integer = -1
    ''' <summary>
    ''' As with HQSpriteNr, -1 means not loaded. LoadOne and Kill treat any number of 0 or below
    ''' that way.
    ''' </summary>
    Public HQSpriteNr2 As Integer = -1
    Public BannerSpriteNr As Integer = -1
    Public BannerSpriteNr2 As Integer = -1
    Public RoundelIconSprite As Integer = -1
    Public RoundelIconSprite2 As Integer = -1
    Public SymbolSpriteNr As Integer = -1
    Public NationalIconSprite As Integer = -1
    ''' <summary>
    ''' Not saved, so it is False after loading or cloning.
    ''' </summary>
    Public TempSelectable As Boolean = False
    ''' <summary>
    ''' Each counter bitmap is a strip of square tiles built by MakeCounterStrip. The High variants
    ''' use the lighter colour.
    ''' </summary>
    Public TempCounter As Bitmap
    Public TempCounterHigh As Bitmap
    Public TempCounterBig As Bitmap
    Public TempCounterBigHigh As Bitmap
    Public TempCountersmall As Bitmap
    Public TempCountersmallHigh As Bitmap
    Public TempRegimeColor As Bitmap
    Public TempRegimeColorBig As Bitmap
    Public TempRegimeColorSmall As Bitmap

    ''' <summary>
    ''' The first argument is not used. Relations cover regimes 0 to regimeCounter (this one
    ''' included), research flags fields 0 to researchCounter, and the statistics the SF and item
    ''' types of data for rounds 0 to its round + 1. Each map of data gets an AI value and power
    ''' layer and the five history layers; the defence, narrow and traffic layers are made on
    ''' first use. minimumDataUsage is only kept for DataClass, which sizes the hexes' regime data
    ''' by it.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regimeCounter As Integer, ByVal researchCounter As Integer, ByVal data As DataClass, ByVal tMinimumDataUsage As Boolean)
        Dim r As Integer
        Dim w As Integer
        Dim h As Integer

        ' Each new regime gets its own LibIdClass object.
        libId = New LibIdClass
        minimumDataUsage = tMinimumDataUsage
        ' Upper bound regimeCounter gives regimeCounter + 1 slots. For example, regimeCounter 3
        ' gives indexes 0 to 3, so every regime, this one included, has a relation and an offer.
        ReDim RegimeRel(regimeCounter)
        ReDim RegimeOffer(regimeCounter)
        ReDim ResField(researchCounter)
        ' Round columns run to data.Round + 1. With Round 5, each statistic gets seven columns, 0
        ' to 6, one past the current round. Nothing in this class grows these arrays afterwards.
        ReDim SKills(data.SFTypeCounter, data.Round + 1)
        ReDim SLoss(data.SFTypeCounter, data.Round + 1)
        ReDim SPresent(data.SFTypeCounter, data.Round + 1)
        ' These running totals have one value per type and no round index.
        ReDim SASKilled(data.SFTypeCounter)
        ReDim SProd(data.ItemTypeCounter, data.Round + 1)
        ReDim SASProdLost(data.ItemTypeCounter)
        ' Keeps the three rows and sets the round columns the same way as the other statistics.
        ReDim ExtraStat(2, data.Round + 1)

        ' Each array gets data.MapCounter + 1 slots, one per map.
        ReDim AIVP(data.MapCounter)
        ReDim AIPower(data.MapCounter)
        ReDim AIDefense(data.MapCounter)
        ReDim OldAINarrow(data.MapCounter)
        ReDim Trafic(data.MapCounter)
        ReDim Trafic2(data.MapCounter)
        ReDim HistoryForce(data.MapCounter)
        ReDim HistorySFType(data.MapCounter)
        ReDim HistoryOwner(data.MapCounter)
        ReDim HistoryHis(data.MapCounter)
        ReDim HistoryDepth(data.MapCounter)
        ' Only seven of the eleven layers are built here, each at its own map's width and height.
        ' The other four slots stay Nothing.
        For r = 0 To data.MapCounter
            ' Layer size follows each map, so maps of different sizes get layers of different
            ' sizes.
            w = data.MapObj(r).MapWidth
            h = data.MapObj(r).MapHeight
            AIVP(r) = New MapMatrix2(w, h)
            AIPower(r) = New MapMatrix2(w, h)
            HistoryForce(r) = New MapMatrix2(w, h)
            HistorySFType(r) = New MapMatrix2(w, h)
            HistoryOwner(r) = New MapMatrix2(w, h)
            HistoryHis(r) = New MapMatrix2(w, h)
            HistoryDepth(r) = New MapMatrix2(w, h)
        Next
    End Sub

    ''' <summary>
    ''' Deep copy by a binary round trip. Sprite numbers and counter bitmaps are not copied; call
    ''' LoadSprites on the copy.
    ''' </summary>
    Public Function Clone() As RegimeClass
        ' BinaryFormatter calls GetObjectData when writing and the protected constructor when
        ' reading, so Clone copies exactly the keys listed there.
        Dim bf As New Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream

        ' Referenced objects such as libId, sandAI, HistoryStep and every MapMatrix2 are
        ' serialized too, so the copy shares none of these objects with this regime.
        bf.Serialize(ms, Me)
        ' Rewinds the stream to the start. Left at its end, Deserialize would find nothing to
        ' read.
        ms.Position = 0
        ' Fields not read by the serializing constructor keep their declared initial values, so
        ' the copy's sprite numbers are -1 and its bitmaps are Nothing.
        Return DirectCast(bf.Deserialize(ms), RegimeClass)
    End Function

    ''' <summary>
    ''' Adds a relation and an offer slot for the regime just appended to DataClass.RegimeObj.
    ''' </summary>
    Public Sub AddRegime()
        Dim nr As Integer

        ' The new index is one past the current upper bound. With slots 0 to 4, nr is 5 and both
        ' arrays end with six slots. RegimeOffer takes its bound from RegimeRel, so the two must
        ' already be the same length.
        nr = RegimeRel.GetUpperBound(0) + 1
        ' Preserve keeps the earlier relations, and the new slot starts at 0.
        ReDim Preserve RegimeRel(nr)
        ReDim Preserve RegimeOffer(nr)
    End Sub

    ''' <summary>
    ''' Drops the relation and offer slots of regime nr; later slots move down one.
    ''' </summary>
    Public Sub Removeregime(ByVal nr As Integer)
        Dim i As Integer
        Dim last As Integer

        ' RegimeOffer is shifted over the same range, which relies on it having the same length as
        ' RegimeRel.
        last = RegimeRel.GetUpperBound(0)
        ' An index outside 0 to the upper bound leaves both arrays unchanged.
        If nr < 0 Or nr > last Then Exit Sub
        ' Shifts every later slot down. Removing 1 from slots 0 to 3 moves slot 2 to 1 and slot 3
        ' to 2, leaving an upper bound of 2.
        For i = nr To last - 1
            RegimeRel(i) = RegimeRel(i + 1)
            RegimeOffer(i) = RegimeOffer(i + 1)
        Next
        ' Cuts the last slot, which now duplicates the one before it. With a single slot, last - 1
        ' is -1, which leaves a zero-length array.
        ReDim Preserve RegimeRel(last - 1)
        ReDim Preserve RegimeOffer(last - 1)
    End Sub

    ''' <summary>
    ''' Adds the flag for the research field just appended to DataClass.ResearchObj; it starts
    ''' not researched.
    ''' </summary>
    Public Sub AddResField()
        ReDim Preserve ResField(ResField.GetUpperBound(0) + 1)
    End Sub

    ''' <summary>
    ''' Drops the flag of research field nr. Later flags move down one, so each index still matches
    ''' the field that follows in order.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim i As Integer
        Dim last As Integer

        last = ResField.GetUpperBound(0)
        ' An out-of-range nr changes nothing.
        If nr < 0 Or nr > last Then Exit Sub
        ' Example: removing field 0 from flags True, False, True moves False to 0 and True to 1.
        For i = nr To last - 1
            ResField(i) = ResField(i + 1)
        Next
        ' Drops the duplicated last flag. Removing the only flag leaves a zero-length array.
        ReDim Preserve ResField(last - 1)
    End Sub

    ''' <summary>
    ''' Adds the per-map layers for a new map of w by h hexes.
    ''' </summary>
    Public Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        Dim nr As Integer

        ' Takes the new map number from AIVP's bound and grows every per-map array to that same
        ' number, so all of them must have had equal length before.
        nr = AIVP.GetUpperBound(0) + 1
        ReDim Preserve AIVP(nr)
        ReDim Preserve AIPower(nr)
        ReDim Preserve AIDefense(nr)
        ReDim Preserve OldAINarrow(nr)
        ReDim Preserve Trafic(nr)
        ReDim Preserve Trafic2(nr)
        ReDim Preserve HistoryForce(nr)
        ReDim Preserve HistorySFType(nr)
        ReDim Preserve HistoryOwner(nr)
        ReDim Preserve HistoryHis(nr)
        ReDim Preserve HistoryDepth(nr)
        ' As in the constructor, only these seven layers are built. The other four arrays get a
        ' new slot holding Nothing.
        AIVP(nr) = New MapMatrix2(w, h)
        AIPower(nr) = New MapMatrix2(w, h)
        HistoryForce(nr) = New MapMatrix2(w, h)
        HistorySFType(nr) = New MapMatrix2(w, h)
        HistoryOwner(nr) = New MapMatrix2(w, h)
        HistoryHis(nr) = New MapMatrix2(w, h)
        HistoryDepth(nr) = New MapMatrix2(w, h)
    End Sub

    ''' <summary>
    ''' Drops the per-map layers of map nr; the layers of later maps move down one.
    ''' </summary>
    Public Sub RemoveMap(ByVal nr As Integer)
        ' The bound of AIVP stands for all eleven per-map arrays.
        Dim i As Integer
        Dim last As Integer

        last = AIVP.GetUpperBound(0)
        ' A map number outside the range leaves every layer in place.
        If nr < 0 Or nr > last Then Exit Sub
        ' Moves references, not data: each later map's layer objects take the next lower index.
        ' Removing map 0 from maps 0 to 2 makes old map 1 index 0 and old map 2 index 1.
        For i = nr To last - 1
            AIVP(i) = AIVP(i + 1)
            AIPower(i) = AIPower(i + 1)
            AIDefense(i) = AIDefense(i + 1)
            OldAINarrow(i) = OldAINarrow(i + 1)
            Trafic(i) = Trafic(i + 1)
            Trafic2(i) = Trafic2(i + 1)
            HistoryForce(i) = HistoryForce(i + 1)
            HistorySFType(i) = HistorySFType(i + 1)
            HistoryOwner(i) = HistoryOwner(i + 1)
            HistoryHis(i) = HistoryHis(i + 1)
            HistoryDepth(i) = HistoryDepth(i + 1)
        Next
        ' Cuts the last slot, which now repeats the one before it. Removing the only map leaves
        ' zero-length arrays, and AddMap can grow them again from bound -1 to index 0.
        ReDim Preserve AIVP(last - 1)
        ReDim Preserve AIPower(last - 1)
        ReDim Preserve AIDefense(last - 1)
        ReDim Preserve OldAINarrow(last - 1)
        ReDim Preserve Trafic(last - 1)
        ReDim Preserve Trafic2(last - 1)
        ReDim Preserve HistoryForce(last - 1)
        ReDim Preserve HistorySFType(last - 1)
        ReDim Preserve HistoryOwner(last - 1)
        ReDim Preserve HistoryHis(last - 1)
        ReDim Preserve HistoryDepth(last - 1)
    End Sub

    ''' <summary>
    ''' Puts card nr (an index into DataClass.ActionCardObj) in the hand.
    ''' </summary>
    Public Sub AddActionCard(ByVal nr As Integer)
        ' Increments the counter first, so from an empty hand (-1) the first card lands at index
        ' 0. ReDim Preserve to the new counter can also cut stale slots left by RemoveActionCard:
        ' after two removals from three cards, the next add shrinks the array from three slots to
        ' two.
        ActionCardCounter = ActionCardCounter + 1
        ReDim Preserve ActionCard(ActionCardCounter)
        ActionCard(ActionCardCounter) = nr
    End Sub

    ''' <summary>
    ''' Takes the card at hand position slot out of the hand; later cards move down one. The array
    ''' keeps its length.
    ''' </summary>
    Public Sub RemoveActionCard(ByVal slot As Integer)
        Dim i As Integer

        ' Checks slot against the hand counter, not the array length, so stale slots past the hand
        ' can't be removed.
        If slot < 0 Or slot > ActionCardCounter Then Exit Sub
        ' Example: removing slot 0 from hand 7, 9, 4 gives 9, 4 with counter 1. Slot 2 still holds
        ' 4 until a later AddActionCard overwrites or cuts it.
        For i = slot To ActionCardCounter - 1
            ActionCard(i) = ActionCard(i + 1)
        Next
        ' Only the counter shrinks, so readers must stop at ActionCardCounter rather than the
        ' array's upper bound.
        ActionCardCounter = ActionCardCounter - 1
    End Sub

    ''' <summary>
    ''' Records that card nr was played in round rnd.
    ''' </summary>
    Public Sub AddActionCardHistory(ByVal nr As Integer, ByVal rnd As Integer)
        ' Both arrays are resized to the new counter before writing, so the card and round stored
        ' here share one index.
        ActionCardHistoryCounter = ActionCardHistoryCounter + 1
        ReDim Preserve ActionCardHistory(ActionCardHistoryCounter)
        ReDim Preserve ActionCardHistoryRound(ActionCardHistoryCounter)
        ActionCardHistory(ActionCardHistoryCounter) = nr
        ActionCardHistoryRound(ActionCardHistoryCounter) = rnd
    End Sub

    ''' <summary>
    ''' Builds the 38-pixel counter backgrounds in the regime colour, one tile per landscape type,
    ''' and the lighter set drawn for selected units.
    ''' </summary>
    Public Sub DoTempCounter()
        ' The strips capture Red, Green, Blue and the landscape count at call time, so later
        ' changes show only after another call.
        TempCounter = MakeCounterStrip(38, False)
        TempCounterHigh = MakeCounterStrip(38, True)
    End Sub

    ''' <summary>
    ''' Builds the same strips at 76 pixels, twice the normal 38.
    ''' </summary>
    Public Sub DoTempCounterBig()
        TempCounterBig = MakeCounterStrip(76, False)
        TempCounterBigHigh = MakeCounterStrip(76, True)
    End Sub

    ''' <summary>
    ''' Builds the same strips at 19 pixels, half the normal 38.
    ''' </summary>
    Public Sub DoTempCounterSmall()
        TempCountersmall = MakeCounterStrip(19, False)
        TempCountersmallHigh = MakeCounterStrip(19, True)
    End Sub

    ''' <summary>
    ''' A strip of size by size tiles, tile k at x = size * k for landscape type k, filled with
    ''' the regime colour (halfway to white when light) and edged in half that colour.
    ''' </summary>
    Private Function MakeCounterStrip(ByVal size As Integer, ByVal light As Boolean) As Bitmap
        Dim tiles As Integer
        Dim k As Integer
        Dim r As Integer
        Dim g As Integer
        Dim b As Integer
        Dim bmp As Bitmap
        Dim gr As Graphics
        Dim brush As SolidBrush
        Dim pen As Pen

        ' Makes one tile per landscape type, counted from the game data reached through
        ' DrawMod.TGame, which must be set before any strip is built.
        tiles = DrawMod.TGame.Data.LandscapeTypeCounter + 1
        ' Keeps the bitmap width above zero when there are no landscape types, since a Bitmap of
        ' width 0 throws.
        If tiles < 1 Then tiles = 1
        ' Clamps each channel to 0 to 255, because Color.FromArgb throws for values outside that
        ' range.
        r = Math.Max(0, Math.Min(255, Red))
        g = Math.Max(0, Math.Min(255, Green))
        b = Math.Max(0, Math.Min(255, Blue))
        If light Then
            ' Moves each channel halfway to white by integer division. Red 100 becomes (100 + 255)
            ' \ 2 = 177, and 255 stays 255.
            r = (r + 255) \ 2
            g = (g + 255) \ 2
            b = (b + 255) \ 2
        End If
        ' Tile k starts at x = size * k. With size 38 and five landscape types, the strip is 190
        ' by 38.
        bmp = New Bitmap(size * tiles, size)
        gr = Graphics.FromImage(bmp)
        brush = New SolidBrush(Color.FromArgb(255, r, g, b))
        ' The edge colour is half the fill, so a fill of 177 gets an edge of 88.
        pen = New Pen(Color.FromArgb(255, r \ 2, g \ 2, b \ 2))
        For k = 0 To tiles - 1
            gr.FillRectangle(brush, size * k, 0, size, size)
            ' Width and height are size - 1 because DrawRectangle covers one pixel more than its
            ' width, which keeps the edge inside its own tile.
            gr.DrawRectangle(pen, size * k, 0, size - 1, size - 1)
        Next
        ' Releases the pen, brush and Graphics here. The bitmap goes to the caller, which keeps it
        ' in a Temp field.
        pen.Dispose()
        brush.Dispose()
        gr.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' Loads flag, banner, roundel and symbol from their file names. A sprite already loaded is
    ''' reloaded into its own number. The national icon drawn on counters is the symbol.
    ''' </summary>
    Public Sub LoadSprites()
        ' Each sprite number is passed in and replaced by what LoadOne returns. A freshly
        ' deserialized or cloned regime starts with numbers of -1, so each file is added as a new
        ' bitmap.
        HQSpriteNr = LoadOne(HQSpriteNr, HQSpriteFileName)
        HQSpriteNr2 = LoadOne(HQSpriteNr2, HQSpriteFileName2)
        BannerSpriteNr = LoadOne(BannerSpriteNr, BannerSpriteFileName)
        BannerSpriteNr2 = LoadOne(BannerSpriteNr2, BannerSpriteFileName2)
        RoundelIconSprite = LoadOne(RoundelIconSprite, RoundelSpriteName)
        RoundelIconSprite2 = LoadOne(RoundelIconSprite2, RoundelSpriteName2)
        SymbolSpriteNr = LoadOne(SymbolSpriteNr, SymbolSpriteName)
        ' Shares the symbol's number, so it needs no separate load or free.
        NationalIconSprite = SymbolSpriteNr
    End Sub

    ''' <summary>
    ''' A number above 0 is reloaded in place with ReloadFile. 0 and -1 both count as not loaded and
    ''' get a new bitmap number from AddFile.
    ''' </summary>
    Private Function LoadOne(ByVal nr As Integer, ByVal filename As String) As Integer
        If nr > 0 Then Return BitmapStore.ReloadFile(nr, filename, False, False, False, False)
        Return BitmapStore.AddFile(filename, False, False, False)
    End Function

    ''' <summary>
    ''' Frees the sprites and the counter bitmaps. Numbers are set to -1, so a second call frees
    ''' nothing.
    ''' </summary>
    Public Sub Kill()
        ' Uses the same above-0 test as LoadOne, so -1 and 0 are never passed to RemoveBitmapNr.
        If HQSpriteNr > 0 Then BitmapStore.RemoveBitmapNr(HQSpriteNr)
        If HQSpriteNr2 > 0 Then BitmapStore.RemoveBitmapNr(HQSpriteNr2)
        If BannerSpriteNr > 0 Then BitmapStore.RemoveBitmapNr(BannerSpriteNr)
        If BannerSpriteNr2 > 0 Then BitmapStore.RemoveBitmapNr(BannerSpriteNr2)
        If RoundelIconSprite > 0 Then BitmapStore.RemoveBitmapNr(RoundelIconSprite)
        If RoundelIconSprite2 > 0 Then BitmapStore.RemoveBitmapNr(RoundelIconSprite2)
        If SymbolSpriteNr > 0 Then BitmapStore.RemoveBitmapNr(SymbolSpriteNr)
        ' Resetting to -1 makes a later LoadSprites add fresh bitmaps instead of reloading freed
        ' numbers.
        HQSpriteNr = -1
        HQSpriteNr2 = -1
        BannerSpriteNr = -1
        BannerSpriteNr2 = -1
        RoundelIconSprite = -1
        RoundelIconSprite2 = -1
        SymbolSpriteNr = -1
        ' This shared the symbol's number, which has already been freed above.
        NationalIconSprite = -1
        ' Only the references are dropped. The next DoTempCounter, DoTempCounterBig or
        ' DoTempCounterSmall call builds new strips. The TempRegimeColor bitmaps are left as they
        ' are.
        TempCounter = Nothing
        TempCounterHigh = Nothing
        TempCounterBig = Nothing
        TempCounterBigHigh = Nothing
        TempCountersmall = Nothing
        TempCountersmallHigh = Nothing
    End Sub

    ''' <summary>
    ''' Stores the name first, so saving and LoadSprites use the new file. ReloadFile is called with
    ''' the current number directly, without LoadOne's above-0 test, and its result becomes the
    ''' number.
    ''' </summary>
    Public Sub ReplaceHQSprite(ByVal filename As String)
        HQSpriteFileName = filename
        HQSpriteNr = BitmapStore.ReloadFile(HQSpriteNr, HQSpriteFileName, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as ReplaceHQSprite for the second HQ sprite.
    ''' </summary>
    Public Sub ReplaceHQSprite2(ByVal filename As String)
        HQSpriteFileName2 = filename
        HQSpriteNr2 = BitmapStore.ReloadFile(HQSpriteNr2, HQSpriteFileName2, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Follows the same pattern for the banner. The stored name is what saving and LoadSprites use
    ''' later.
    ''' </summary>
    Public Sub ReplaceBannerSprite(ByVal filename As String)
        BannerSpriteFileName = filename
        BannerSpriteNr = BitmapStore.ReloadFile(BannerSpriteNr, BannerSpriteFileName, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Follows the same pattern for the second banner.
    ''' </summary>
    Public Sub ReplaceBannerSprite2(ByVal filename As String)
        BannerSpriteFileName2 = filename
        BannerSpriteNr2 = BitmapStore.ReloadFile(BannerSpriteNr2, BannerSpriteFileName2, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Follows the same pattern for the roundel.
    ''' </summary>
    Public Sub ReplaceRoundelSprite(ByVal filename As String)
        RoundelSpriteName = filename
        RoundelIconSprite = BitmapStore.ReloadFile(RoundelIconSprite, RoundelSpriteName, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Follows the same pattern for the second roundel.
    ''' </summary>
    Public Sub ReplaceRoundelSprite2(ByVal filename As String)
        RoundelSpriteName2 = filename
        RoundelIconSprite2 = BitmapStore.ReloadFile(RoundelIconSprite2, RoundelSpriteName2, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Follows the same pattern, and also sets NationalIconSprite to the new number, as LoadSprites
    ''' does.
    ''' </summary>
    Public Sub ReplaceSymbolSprite(ByVal filename As String)
        SymbolSpriteName = filename
        SymbolSpriteNr = BitmapStore.ReloadFile(SymbolSpriteNr, SymbolSpriteName, False, False, False, False)
        NationalIconSprite = SymbolSpriteNr
    End Sub

    ''' <summary>
    ''' Every key written here is read back under the same name in the constructor below. Sprite
    ''' numbers and the bitmaps are not written.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Values are stored by key, not position, so the order here need not match the reading
        ' constructor. Only the names and types have to match.
        info.AddValue("id", id)
        ' Object values such as libId, sandAI, HistoryStep and the MapMatrix2 arrays are
        ' serialized as part of the same graph, so their classes must be serializable too.
        info.AddValue("libId", libId)
        info.AddValue("Name", Name)
        info.AddValue("People", People)
        info.AddValue("AI", AI)
        info.AddValue("Sleep", Sleep)
        info.AddValue("minimumDataUsage", minimumDataUsage)
        info.AddValue("UberRegime", UberRegime)
        ' Arrays are written at their current lengths, and the reader restores those lengths
        ' unchanged.
        info.AddValue("RegimeRel", RegimeRel)
        info.AddValue("RegimeOffer", RegimeOffer)
        info.AddValue("DipBlock", DipBlock)
        info.AddValue("hideFromList", hideFromList)
        info.AddValue("PbemPlayer", PbemPlayer)
        info.AddValue("PassWord", PassWord)
        info.AddValue("RandomCode", RandomCode)
        info.AddValue("FirstRound", FirstRound)
        info.AddValue("Version", Version)
        info.AddValue("subVersion", subVersion)
        info.AddValue("LastVersion", LastVersion)
        info.AddValue("ResPts", ResPts)
        info.AddValue("ResField", ResField)
        info.AddValue("RegimeSlot", RegimeSlot)
        info.AddValue("ProdBonus", ProdBonus)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("FerryEffectivity", FerryEffectivity)
        info.AddValue("OfficerPool", OfficerPool)
        info.AddValue("HQName", HQName)
        info.AddValue("HQNumber", HQNumber)
        info.AddValue("UnitName", UnitName)
        info.AddValue("UnitNumber", UnitNumber)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("Red2", Red2)
        info.AddValue("Green2", Green2)
        info.AddValue("Blue2", Blue2)
        info.AddValue("Red3", Red3)
        info.AddValue("Green3", Green3)
        info.AddValue("Blue3", Blue3)
        info.AddValue("Red4", Red4)
        info.AddValue("Green4", Green4)
        info.AddValue("Blue4", Blue4)
        info.AddValue("Mirror", Mirror)
        info.AddValue("HQSpriteOverrule", HQSpriteOverrule)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("newGfxVidcom", newGfxVidcom)
        info.AddValue("UseAlternateActionCardPics", UseAlternateActionCardPics)
        info.AddValue("HQSpriteFileName", HQSpriteFileName)
        info.AddValue("HQSpriteFileName2", HQSpriteFileName2)
        info.AddValue("BannerSpriteFileName", BannerSpriteFileName)
        info.AddValue("BannerSpriteFileName2", BannerSpriteFileName2)
        info.AddValue("RoundelSpriteName", RoundelSpriteName)
        info.AddValue("RoundelSpriteName2", RoundelSpriteName2)
        info.AddValue("SymbolSpriteName", SymbolSpriteName)
        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCard", ActionCard)
        info.AddValue("ActionCardHistoryCounter", ActionCardHistoryCounter)
        info.AddValue("ActionCardHistory", ActionCardHistory)
        info.AddValue("ActionCardHistoryRound", ActionCardHistoryRound)
        info.AddValue("MessCounter", MessCounter)
        info.AddValue("MessString", MessString)
        info.AddValue("MessWav", MessWav)
        info.AddValue("MessFrontPic", MessFrontPic)
        info.AddValue("MessBackPic", MessBackPic)
        info.AddValue("MesStyle", MesStyle)
        info.AddValue("MesNote", MesNote)
        info.AddValue("MesNote2", MesNote2)
        info.AddValue("MesGroup", MesGroup)
        info.AddValue("MesName", MesName)
        info.AddValue("MesChosen", MesChosen)
        info.AddValue("MesHideFromStart", MesHideFromStart)
        info.AddValue("MesHideFromTab", MesHideFromTab)
        info.AddValue("SKills", SKills)
        info.AddValue("SLoss", SLoss)
        info.AddValue("SPresent", SPresent)
        info.AddValue("SProd", SProd)
        info.AddValue("SASKilled", SASKilled)
        info.AddValue("SASProdLost", SASProdLost)
        info.AddValue("SASSupplyLost", SASSupplyLost)
        info.AddValue("SASSupplyKilled", SASSupplyKilled)
        info.AddValue("ExtraStat", ExtraStat)
        info.AddValue("TempPPIncrease", TempPPIncrease)
        info.AddValue("TempRegimeSlotPredict", TempRegimeSlotPredict)
        info.AddValue("LastTempRegimeSlotPredict", LastTempRegimeSlotPredict)
        info.AddValue("TempRegimeSlotIncrease", TempRegimeSlotIncrease)
        info.AddValue("LisPoints", LisPoints)
        info.AddValue("AIHelpCombat", AIHelpCombat)
        info.AddValue("AIHelpMove", AIHelpMove)
        info.AddValue("AIHelpStrategic", AIHelpStrategic)
        ' Stored as a Single, so the reader must use GetSingle to match.
        info.AddValue("AIConservative", AIConservative)
        info.AddValue("AIStance", AIStance)
        info.AddValue("AIGroupCounter", AIGroupCounter)
        info.AddValue("AIGroupType", AIGroupType)
        info.AddValue("AIGroupName", AIGroupName)
        info.AddValue("AIGroupHis", AIGroupHis)
        info.AddValue("AIGroupLastAttack", AIGroupLastAttack)
        info.AddValue("AIGroupLastDefend", AIGroupLastDefend)
        info.AddValue("AIGroupLastFollowUp", AIGroupLastFollowUp)
        info.AddValue("AIGroupLastFallBack", AIGroupLastFallBack)
        info.AddValue("AICorpsTopGroup", AICorpsTopGroup)
        info.AddValue("AIVP", AIVP)
        info.AddValue("AIPower", AIPower)
        info.AddValue("AIDefense", AIDefense)
        info.AddValue("OldAINarrow", OldAINarrow)
        info.AddValue("Trafic", Trafic)
        info.AddValue("Trafic2", Trafic2)
        ' May be Nothing, since the constructor never sets it. AddValue then stores a null value.
        info.AddValue("sandAI", sandAI)
        info.AddValue("HistoryStepCounter", HistoryStepCounter)
        info.AddValue("HistoryStep", HistoryStep)
        info.AddValue("HistoryForce", HistoryForce)
        info.AddValue("HistorySFType", HistorySFType)
        info.AddValue("HistoryOwner", HistoryOwner)
        info.AddValue("HistoryHis", HistoryHis)
        info.AddValue("HistoryDepth", HistoryDepth)
        info.AddValue("LoadTransferUnit", LoadTransferUnit)
        info.AddValue("LoadTransferHistorical", LoadTransferHistorical)
        info.AddValue("LoadResearchTransfer", LoadResearchTransfer)
        info.AddValue("LoadAreaSlot", LoadAreaSlot)
        info.AddValue("LoadPerHex", LoadPerHex)
    End Sub

    ''' <summary>
    ''' The formatter calls this during Deserialize, including inside Clone. Each Get call throws a
    ''' SerializationException when its key is missing, so a new saved field needs both an AddValue
    ''' above and a read here, and data lacking any key fails to load.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        id = info.GetInt32("id")
        ' DirectCast throws an InvalidCastException if the stored object is not a LibIdClass.
        libId = DirectCast(info.GetValue("libId", GetType(LibIdClass)), LibIdClass)
        Name = info.GetString("Name")
        People = info.GetInt32("People")
        AI = info.GetBoolean("AI")
        Sleep = info.GetBoolean("Sleep")
        minimumDataUsage = info.GetBoolean("minimumDataUsage")
        UberRegime = info.GetInt32("UberRegime")
        ' Array lengths come from the saved data, not from the current number of regimes, research
        ' fields or maps.
        RegimeRel = DirectCast(info.GetValue("RegimeRel", GetType(Integer())), Integer())
        RegimeOffer = DirectCast(info.GetValue("RegimeOffer", GetType(Integer())), Integer())
        DipBlock = info.GetBoolean("DipBlock")
        hideFromList = info.GetBoolean("hideFromList")
        PbemPlayer = info.GetInt32("PbemPlayer")
        PassWord = info.GetString("PassWord")
        RandomCode = info.GetInt32("RandomCode")
        FirstRound = info.GetInt32("FirstRound")
        Version = info.GetInt32("Version")
        subVersion = info.GetString("subVersion")
        LastVersion = info.GetInt32("LastVersion")
        ResPts = info.GetInt32("ResPts")
        ' A Boolean array, so the requested type must match the one that was written.
        ResField = DirectCast(info.GetValue("ResField", GetType(Boolean())), Boolean())
        RegimeSlot = DirectCast(info.GetValue("RegimeSlot", GetType(Integer())), Integer())
        ProdBonus = info.GetInt32("ProdBonus")
        BaseMorale = info.GetInt32("BaseMorale")
        FerryEffectivity = info.GetInt32("FerryEffectivity")
        OfficerPool = info.GetInt32("OfficerPool")
        HQName = info.GetString("HQName")
        HQNumber = info.GetInt32("HQNumber")
        UnitName = info.GetString("UnitName")
        UnitNumber = info.GetInt32("UnitNumber")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        Red2 = info.GetInt32("Red2")
        Green2 = info.GetInt32("Green2")
        Blue2 = info.GetInt32("Blue2")
        Red3 = info.GetInt32("Red3")
        Green3 = info.GetInt32("Green3")
        Blue3 = info.GetInt32("Blue3")
        Red4 = info.GetInt32("Red4")
        Green4 = info.GetInt32("Green4")
        Blue4 = info.GetInt32("Blue4")
        Mirror = info.GetBoolean("Mirror")
        HQSpriteOverrule = info.GetBoolean("HQSpriteOverrule")
        ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        newGfxVidcom = info.GetBoolean("newGfxVidcom")
        UseAlternateActionCardPics = info.GetBoolean("UseAlternateActionCardPics")
        HQSpriteFileName = info.GetString("HQSpriteFileName")
        HQSpriteFileName2 = info.GetString("HQSpriteFileName2")
        BannerSpriteFileName = info.GetString("BannerSpriteFileName")
        BannerSpriteFileName2 = info.GetString("BannerSpriteFileName2")
        RoundelSpriteName = info.GetString("RoundelSpriteName")
        RoundelSpriteName2 = info.GetString("RoundelSpriteName2")
        SymbolSpriteName = info.GetString("SymbolSpriteName")
        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ActionCard = DirectCast(info.GetValue("ActionCard", GetType(Integer())), Integer())
        ActionCardHistoryCounter = info.GetInt32("ActionCardHistoryCounter")
        ActionCardHistory = DirectCast(info.GetValue("ActionCardHistory", GetType(Integer())), Integer())
        ActionCardHistoryRound = DirectCast(info.GetValue("ActionCardHistoryRound", GetType(Integer())), Integer())
        MessCounter = info.GetInt32("MessCounter")
        MessString = DirectCast(info.GetValue("MessString", GetType(String())), String())
        MessWav = DirectCast(info.GetValue("MessWav", GetType(String())), String())
        MessFrontPic = DirectCast(info.GetValue("MessFrontPic", GetType(Integer())), Integer())
        MessBackPic = DirectCast(info.GetValue("MessBackPic", GetType(Integer())), Integer())
        MesStyle = DirectCast(info.GetValue("MesStyle", GetType(Integer())), Integer())
        MesNote = DirectCast(info.GetValue("MesNote", GetType(String())), String())
        MesNote2 = DirectCast(info.GetValue("MesNote2", GetType(String())), String())
        MesGroup = DirectCast(info.GetValue("MesGroup", GetType(Integer())), Integer())
        MesName = DirectCast(info.GetValue("MesName", GetType(String())), String())
        MesChosen = DirectCast(info.GetValue("MesChosen", GetType(Integer())), Integer())
        MesHideFromStart = DirectCast(info.GetValue("MesHideFromStart", GetType(Boolean())), Boolean())
        MesHideFromTab = DirectCast(info.GetValue("MesHideFromTab", GetType(Boolean())), Boolean())
        ' Two-dimensional arrays must be requested as Integer(,) to cast back.
        SKills = DirectCast(info.GetValue("SKills", GetType(Integer(,))), Integer(,))
        SLoss = DirectCast(info.GetValue("SLoss", GetType(Integer(,))), Integer(,))
        SPresent = DirectCast(info.GetValue("SPresent", GetType(Integer(,))), Integer(,))
        SProd = DirectCast(info.GetValue("SProd", GetType(Integer(,))), Integer(,))
        SASKilled = DirectCast(info.GetValue("SASKilled", GetType(Integer())), Integer())
        SASProdLost = DirectCast(info.GetValue("SASProdLost", GetType(Integer())), Integer())
        SASSupplyLost = info.GetInt32("SASSupplyLost")
        SASSupplyKilled = info.GetInt32("SASSupplyKilled")
        ExtraStat = DirectCast(info.GetValue("ExtraStat", GetType(Integer(,))), Integer(,))
        TempPPIncrease = info.GetInt32("TempPPIncrease")
        TempRegimeSlotPredict = DirectCast(info.GetValue("TempRegimeSlotPredict", GetType(Integer())), Integer())
        LastTempRegimeSlotPredict = DirectCast(info.GetValue("LastTempRegimeSlotPredict", GetType(Integer())), Integer())
        TempRegimeSlotIncrease = DirectCast(info.GetValue("TempRegimeSlotIncrease", GetType(Integer())), Integer())
        ' Three-dimensional, matching the declared shape of LisPoints.
        LisPoints = DirectCast(info.GetValue("LisPoints", GetType(Integer(,,))), Integer(,,))
        AIHelpCombat = info.GetInt32("AIHelpCombat")
        AIHelpMove = info.GetInt32("AIHelpMove")
        AIHelpStrategic = info.GetInt32("AIHelpStrategic")
        AIConservative = info.GetSingle("AIConservative")
        AIStance = info.GetInt32("AIStance")
        AIGroupCounter = info.GetInt32("AIGroupCounter")
        AIGroupType = DirectCast(info.GetValue("AIGroupType", GetType(Integer())), Integer())
        AIGroupName = DirectCast(info.GetValue("AIGroupName", GetType(String())), String())
        AIGroupHis = DirectCast(info.GetValue("AIGroupHis", GetType(Integer())), Integer())
        AIGroupLastAttack = DirectCast(info.GetValue("AIGroupLastAttack", GetType(Integer())), Integer())
        AIGroupLastDefend = DirectCast(info.GetValue("AIGroupLastDefend", GetType(Integer())), Integer())
        AIGroupLastFollowUp = DirectCast(info.GetValue("AIGroupLastFollowUp", GetType(Integer())), Integer())
        AIGroupLastFallBack = DirectCast(info.GetValue("AIGroupLastFallBack", GetType(Integer())), Integer())
        AICorpsTopGroup = DirectCast(info.GetValue("AICorpsTopGroup", GetType(Integer())), Integer())
        ' Map layers come back with Nothing in any slot that was Nothing when saved.
        AIVP = DirectCast(info.GetValue("AIVP", GetType(MapMatrix2())), MapMatrix2())
        AIPower = DirectCast(info.GetValue("AIPower", GetType(MapMatrix2())), MapMatrix2())
        AIDefense = DirectCast(info.GetValue("AIDefense", GetType(MapMatrix2())), MapMatrix2())
        OldAINarrow = DirectCast(info.GetValue("OldAINarrow", GetType(MapMatrix2())), MapMatrix2())
        Trafic = DirectCast(info.GetValue("Trafic", GetType(MapMatrix2())), MapMatrix2())
        Trafic2 = DirectCast(info.GetValue("Trafic2", GetType(MapMatrix2())), MapMatrix2())
        ' Nothing if no sandAI was set before saving.
        sandAI = DirectCast(info.GetValue("sandAI", GetType(SandAIClass)), SandAIClass)
        HistoryStepCounter = info.GetInt32("HistoryStepCounter")
        HistoryStep = DirectCast(info.GetValue("HistoryStep", GetType(HistoryStepClass())), HistoryStepClass())
        HistoryForce = DirectCast(info.GetValue("HistoryForce", GetType(MapMatrix2())), MapMatrix2())
        HistorySFType = DirectCast(info.GetValue("HistorySFType", GetType(MapMatrix2())), MapMatrix2())
        HistoryOwner = DirectCast(info.GetValue("HistoryOwner", GetType(MapMatrix2())), MapMatrix2())
        HistoryHis = DirectCast(info.GetValue("HistoryHis", GetType(MapMatrix2())), MapMatrix2())
        HistoryDepth = DirectCast(info.GetValue("HistoryDepth", GetType(MapMatrix2())), MapMatrix2())
        LoadTransferUnit = info.GetBoolean("LoadTransferUnit")
        LoadTransferHistorical = info.GetBoolean("LoadTransferHistorical")
        LoadResearchTransfer = info.GetBoolean("LoadResearchTransfer")
        LoadAreaSlot = info.GetInt32("LoadAreaSlot")
        ' Fields not read here keep their declared initial values: the sprite numbers,
        ' TempSelectable and the bitmaps.
        LoadPerHex = info.GetInt32("LoadPerHex")
    End Sub
End Class
