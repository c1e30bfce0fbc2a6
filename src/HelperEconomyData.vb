''' <summary>
''' Working copy of one zone's economy. The zone economy code sets the zone and regime it works on
''' (zoneId, locNr, regid ...), calls Input to load the zone keys, the location stocks and the
''' regime keys into the fields, lets its phases change the fields, and calls Output to store
''' them again. Output writes only the values that differ from what Input read, so keys written
''' straight into the lists between Input and Output are kept.
''' </summary>
Public Class HelperEconomyData
    ''' <summary>
    ''' The game whose data lists, map and locations are read and written by every method here; it
    ''' is set once by the constructor.
    ''' </summary>
    Private game As GameClass
    ' Values as read by the last Input, by key name; Output compares against them.
    Private inputValues As SimpleStringList
    ''' <summary>
    ''' The regime id that credits and moralityScore were read from by the last Input. Output writes
    ''' these two keys back to it unless a regime id is passed in.
    ''' </summary>
    Private regimeKeyId As Integer
    ''' <summary>
    ''' The regime id that virtus was read from: regid, or origRegimeId when that is above 0. Output
    ''' always writes virtus back here, whatever regime id it is passed.
    ''' </summary>
    Private virtusRegimeId As Integer

    'stringlists
    Public slotZones As Integer
    ''' <summary>
    ''' Each slot is an index into game.Data.StringListObj, resolved once by the constructor. The
    ''' other methods use these indexes to reach the zone, regime, character, culture and trade
    ''' lists.
    ''' </summary>
    Public slotZoneKeys As Integer
    Public slotZoneOrders As Integer
    Public slotZoneRegKeys As Integer
    Public slotRegimes As Integer
    Public slotRegimeKeys As Integer
    Public slotRegReg As Integer
    Public slotAssets As Integer
    Public slotAssetTypes As Integer
    Public slotAssetPresentation As Integer
    Public slotConstructionCost As Integer
    Public slotProdCost As Integer
    Public slotItemType As Integer
    Public slotMilitiaUnits As Integer
    Public slotMilitiaTroops As Integer
    Public slotMilitiaNames As Integer
    Public slotFlags As Integer
    Public slotFlagInstructions As Integer
    Public slotGameKeys As Integer
    Public slotTradeLog As Integer
    Public slotBaseValues As Integer
    Public slotTraders As Integer
    Public slotTraderZones As Integer
    Public slotTraderItems As Integer
    Public slotCharacter As Integer
    Public slotLeaderFeat As Integer
    Public slotCulture As Integer
    Public slotCultureKeys As Integer
    Public slotModels As Integer

    'map matrices (hex library variables)
    Public zones As AIMatrix
    ''' <summary>
    ''' Each matrix is filled by the constructor with one hex library variable for every hex of map
    ''' 0. The matrices are snapshots: writing to them does not change the hexes.
    ''' </summary>
    Public rad As AIMatrix
    Public temperatures As AIMatrix
    Public hexFreeFolk As AIMatrix
    'planet wide hazards (game keys 1 and 2)
    Public atmosHazard As Integer
    ''' <summary>
    ''' Read once by the constructor from the game key list, and never written back by Output.
    ''' </summary>
    Public bioHazard As Integer

    'zone and regime being worked on
    Public zoneId As Integer
    ''' <summary>
    ''' Row of zoneId in the zone list, found by Input. It stays -1 until Input runs.
    ''' </summary>
    Public zoneNr As Integer = -1
    Public zoneName As String = ""
    Public locId As Integer = -1
    ''' <summary>
    ''' Index into game.Data.LocObj, set by the caller before Input. When it is below 0 or above
    ''' LocCounter, ItemIn reads 0 for every stock and ItemOut writes nothing.
    ''' </summary>
    Public locNr As Integer = -1
    ''' <summary>
    ''' When this is above 0, Input reads virtus from this regime and not from regid. Input does not
    ''' reset it, so a value left over from an earlier zone carries over unless the caller changes
    ''' it.
    ''' </summary>
    Public origRegimeId As Integer
    Public origRegimeNr As Integer = -1
    Public currentRegimeId As Integer
    Public currentRegimeNr As Integer = -1
    Public regid As Integer
    ''' <summary>
    ''' Index of regid in game.Data.RegimeObj. It is -1 when no regime is resolved.
    ''' </summary>
    Public reg As Integer = -1
    Public regtype As Integer
    Public regCulture As Integer
    Public regCultureGroup As Integer
    Public zoneCultureId As Integer
    ''' <summary>
    ''' Id of the character found for the zone by Input. It is -1 when the lookup gives a value
    ''' below 1.
    ''' </summary>
    Public governorCharId As Integer = -1

    'regime keys
    Public virtus As Integer
    ''' <summary>
    ''' Regime keys are kept apart from zone keys because they go through RegimeKeyIn and
    ''' RegimeKeyOut, which use the regime key list.
    ''' </summary>
    Public regimeCredits As Integer
    Public moralityScore As Integer

    'zone keys
    Public pop As Integer
    ''' <summary>
    ''' Every field from pop down to tempExposureFreeFolkLoss is read in Input and written in Output
    ''' under a key spelled exactly like the field. A new zone key needs its field plus one line in
    ''' each of the two methods.
    ''' </summary>
    Public worker As Integer
    Public freeFolk As Integer
    Public unrest As Integer
    Public danger As Integer
    Public fear As Integer
    Public workerHapiness As Integer
    Public popHapiness As Integer
    Public popLoyalty As Integer
    Public popCredits As Integer
    Public privateFood As Integer
    Public privateWater As Integer
    Public city As Integer
    Public dynasty As Integer
    Public cas As Integer
    Public culture As Integer
    Public education As Integer
    Public entertainment As Integer
    Public health As Integer
    Public security As Integer
    Public qol As Integer
    Public qol_security As Integer
    Public qol_health As Integer
    Public qol_education As Integer
    Public qol_entertainment As Integer
    Public qol_luxury As Integer
    Public militancy As Integer
    Public militiaManpower As Integer
    Public militiaEquipment As Integer
    Public occupationMode As Integer
    Public administrativeStrain As Integer
    Public popPoints As Integer
    Public workerPoints As Integer
    Public privateCreditsGrowth As Integer
    Public privateAssetIncome As Integer
    Public hiddenEconomyIncome As Integer
    Public sellingFoodIncome As Integer
    Public BuyingPopExpenses As Integer
    Public buyingLuxuriesExpenses As Integer
    Public buyingLuxuriesExpensesForWorkers As Integer
    Public buyingFoodExpenses As Integer
    Public BuyingAssetsExpenses As Integer
    Public netPrivateIncome As Integer
    Public debtExpenses As Integer
    Public workerSalaryNeed As Integer
    Public workerSalaryGiven As Integer
    Public workerSalaryBuyFood As Integer
    Public colonistBonus As Integer
    Public recruitBonus As Integer
    Public publicBudgetGiven As Integer
    Public emergencyFoodGiven As Integer
    Public rebelManpower As Integer
    Public privateDebt As Integer
    Public taxDebt As Integer
    Public workerApartmentPoints As Integer
    Public socialHousingPoints As Integer
    ' Losses of the last exposure pass, kept for the next day's early economy.
    Public tempExposurePopLoss As Integer
    Public tempExposureWorkerLoss As Integer
    Public tempExposureFreeFolkLoss As Integer

    'location stocks and storage limits (items 5, 7, 9 and the limit items 16 to 22)
    Public water As Integer
    ''' <summary>
    ''' Each of these fields maps to a fixed item id in Input and Output, so the item id, not the
    ''' field order, decides which stock a field holds.
    ''' </summary>
    Public food As Integer
    Public recruits As Integer
    Public maxWater As Integer
    Public maxFood As Integer
    Public maxFuel As Integer
    Public maxAmmo As Integer
    Public maxEnergy As Integer
    Public maxIP As Integer

    'worked out by Input, or only for the current pass
    Public orig_privateFood As Integer
    Public workerHousingMod As Integer
    ''' <summary>
    ''' Reset to 0 by every Input. It is never read from or written to any list here, so it only
    ''' lives for the current pass.
    ''' </summary>
    Public foodConsumed As Integer

    ''' <summary>
    ''' Looks up the stringlists, reads the zone, radiation, temperature and free folk maps and the
    ''' planet hazards, and starts out on the regime whose turn it is.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal datalib As String)
        ' These hold the four hex library variable indexes, looked up once before the loops over
        ' the whole map.
        Dim x As Integer
        Dim y As Integer
        Dim varZones As Integer
        Dim varRad As Integer
        Dim varTemp As Integer
        Dim varFreeFolk As Integer

        ' The empty list makes an Output before any Input write every value, because no key is
        ' found to compare against.
        game = tgame
        inputValues = New SimpleStringList

        ' Each lookup passes the library name and a list number to CheckStringlistID.
        ' GetStringListByID then turns the result into the index used with StringListObj.
        slotZones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 123, 0, 0))
        slotZoneKeys = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 160, 0, 0))
        slotZoneOrders = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 289, 0, 0))
        slotZoneRegKeys = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 288, 0, 0))
        slotRegimes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 143, 0, 0))
        slotRegimeKeys = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 210, 0, 0))
        slotRegReg = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 275, 0, 0))
        slotAssets = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 148, 0, 0))
        slotAssetTypes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 144, 0, 0))
        slotAssetPresentation = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 166, 0, 0))
        slotConstructionCost = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 150, 0, 0))
        slotProdCost = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 146, 0, 0))
        slotItemType = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 149, 0, 0))
        slotMilitiaUnits = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 170, 0, 0))
        slotMilitiaTroops = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 171, 0, 0))
        slotMilitiaNames = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 172, 0, 0))
        slotFlags = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 168, 0, 0))
        slotFlagInstructions = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 169, 0, 0))
        slotGameKeys = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 156, 0, 0))
        slotTradeLog = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 400, 0, 0))
        slotCharacter = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 196, 0, 0))
        slotLeaderFeat = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 376, 0, 0))
        slotCulture = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 306, 0, 0))
        slotCultureKeys = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 308, 0, 0))
        slotModels = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 228, 0, 0))
        ' These four lists come from the SE_Trade library and not from datalib.
        slotBaseValues = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 251, 0, 0))
        slotTraders = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        slotTraderZones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        slotTraderItems = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 254, 0, 0))

        atmosHazard = CInt(Val(game.Data.StringListObj(slotGameKeys).GetData(0, 1, 2)))
        bioHazard = CInt(Val(game.Data.StringListObj(slotGameKeys).GetData(0, 2, 2)))

        ' The AIMatrix objects below are built on DC2AIObj, so it is created first when the game
        ' has none.
        If IsNothing(game.DC2AIObj) Then game.DC2AIObj = New DC2AIClass(game)
        zones = New AIMatrix(game.DC2AIObj)
        rad = New AIMatrix(game.DC2AIObj)
        temperatures = New AIMatrix(game.DC2AIObj)
        hexFreeFolk = New AIMatrix(game.DC2AIObj)
        varZones = game.Data.FindLibVar("Zones", datalib)
        varRad = game.Data.FindLibVar("rad", datalib)
        varTemp = game.Data.FindLibVar("Temperature", datalib)
        varFreeFolk = game.Data.FindLibVar("freeFolk", datalib)
        ' Both loops include their upper bounds. With MapWidth 10 and MapHeight 5, that copies 11
        ' by 6 hexes.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                zones.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varZones)
                rad.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varRad)
                temperatures.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varTemp)
                hexFreeFolk.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varFreeFolk)
            Next
        Next

        ' This starts on the regime whose turn it is. The regime columns are only read when Turn
        ' gives an index of 0 or more.
        reg = game.Data.Turn
        If reg > -1 Then
            regid = game.Data.RegimeObj(reg).id
            regtype = CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, regid, 1)))
            regCulture = CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, regid, 2)))
            regCultureGroup = CInt(Val(game.Data.StringListObj(slotCulture).GetData(0, regCulture, 1)))
        End If
    End Sub

    ''' <summary>
    ''' Loads zone zoneId for regime regimeId. With -1 the regime the caller set in regid is used,
    ''' and when that is not set either, the zone's owner from the zone list. Regime keys come from
    ''' that regime, except virtus, which belongs to the zone's original owner when it has one.
    ''' </summary>
    Public Sub Input(ByVal regimeId As Integer)
        ' A fresh list means Output compares only against what this Input read, never against
        ' values from an earlier zone.
        inputValues = New SimpleStringList
        ' A regime id of -1 keeps whatever regid the caller or an earlier Input left. When the
        ' result is below 1, the zone's owner from the zone list is used. For example, Input(-1)
        ' with regid 0 and an owner of 3 gives regid 3.
        If regimeId > -1 Then regid = regimeId
        If regid < 1 Then regid = CInt(Val(game.Data.StringListObj(slotZones).GetData(0, zoneId, 8)))
        ' reg is cleared first, so a regime index from an earlier zone does not stay when regid
        ' ends up 0.
        reg = -1
        If regid > 0 Then reg = game.HandyFunctionsObj.GetRegimeByID(regid)
        regtype = CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, regid, 1)))
        regCulture = CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, regid, 2)))
        regCultureGroup = CInt(Val(game.Data.StringListObj(slotCulture).GetData(0, regCulture, 1)))

        ' The zone is always addressed by zoneId in the lists. zoneNr is only the row number kept
        ' for callers.
        zoneNr = game.Data.StringListObj(slotZones).FindRow(0, zoneId)
        zoneCultureId = CInt(Val(game.Data.StringListObj(slotZones).GetData(0, zoneId, 9)))
        ' Stored under its own name, so Output writes column 9 back only when the culture changed.
        inputValues.Add("zoneCultureId", zoneCultureId)
        ' The character list is searched with two column tests, one of them for this zoneId. A
        ' result below 1 is turned into -1.
        governorCharId = CInt(Val(game.Data.StringListObj(slotCharacter).GetData2(6, 10, 7, zoneId, 0)))
        If governorCharId < 1 Then governorCharId = -1

        ' For example, with regid 7 and origRegimeId 4, credits and moralityScore come from regime
        ' 7 and virtus from regime 4.
        regimeKeyId = regid
        virtusRegimeId = regid
        If origRegimeId > 0 Then virtusRegimeId = origRegimeId
        regimeCredits = RegimeKeyIn(regimeKeyId, "credits")
        moralityScore = RegimeKeyIn(regimeKeyId, "moralityScore")
        virtus = RegimeKeyIn(virtusRegimeId, "virtus")

        ' Each call also records the value read, which is what lets Output skip keys the phases
        ' left unchanged.
        pop = ZoneKeyIn("pop")
        worker = ZoneKeyIn("worker")
        freeFolk = ZoneKeyIn("freeFolk")
        unrest = ZoneKeyIn("unrest")
        danger = ZoneKeyIn("danger")
        fear = ZoneKeyIn("fear")
        workerHapiness = ZoneKeyIn("workerHapiness")
        popHapiness = ZoneKeyIn("popHapiness")
        popLoyalty = ZoneKeyIn("popLoyalty")
        popCredits = ZoneKeyIn("popCredits")
        privateFood = ZoneKeyIn("privateFood")
        privateWater = ZoneKeyIn("privateWater")
        city = ZoneKeyIn("city")
        dynasty = ZoneKeyIn("dynasty")
        cas = ZoneKeyIn("cas")
        culture = ZoneKeyIn("culture")
        education = ZoneKeyIn("education")
        entertainment = ZoneKeyIn("entertainment")
        health = ZoneKeyIn("health")
        security = ZoneKeyIn("security")
        qol = ZoneKeyIn("qol")
        qol_security = ZoneKeyIn("qol_security")
        qol_health = ZoneKeyIn("qol_health")
        qol_education = ZoneKeyIn("qol_education")
        qol_entertainment = ZoneKeyIn("qol_entertainment")
        qol_luxury = ZoneKeyIn("qol_luxury")
        militancy = ZoneKeyIn("militancy")
        militiaManpower = ZoneKeyIn("militiaManpower")
        militiaEquipment = ZoneKeyIn("militiaEquipment")
        occupationMode = ZoneKeyIn("occupationMode")
        administrativeStrain = ZoneKeyIn("administrativeStrain")
        popPoints = ZoneKeyIn("popPoints")
        workerPoints = ZoneKeyIn("workerPoints")
        privateCreditsGrowth = ZoneKeyIn("privateCreditsGrowth")
        privateAssetIncome = ZoneKeyIn("privateAssetIncome")
        hiddenEconomyIncome = ZoneKeyIn("hiddenEconomyIncome")
        sellingFoodIncome = ZoneKeyIn("sellingFoodIncome")
        BuyingPopExpenses = ZoneKeyIn("BuyingPopExpenses")
        buyingLuxuriesExpenses = ZoneKeyIn("buyingLuxuriesExpenses")
        buyingLuxuriesExpensesForWorkers = ZoneKeyIn("buyingLuxuriesExpensesForWorkers")
        buyingFoodExpenses = ZoneKeyIn("buyingFoodExpenses")
        BuyingAssetsExpenses = ZoneKeyIn("BuyingAssetsExpenses")
        netPrivateIncome = ZoneKeyIn("netPrivateIncome")
        debtExpenses = ZoneKeyIn("debtExpenses")
        workerSalaryNeed = ZoneKeyIn("workerSalaryNeed")
        workerSalaryGiven = ZoneKeyIn("workerSalaryGiven")
        workerSalaryBuyFood = ZoneKeyIn("workerSalaryBuyFood")
        colonistBonus = ZoneKeyIn("colonistBonus")
        recruitBonus = ZoneKeyIn("recruitBonus")
        publicBudgetGiven = ZoneKeyIn("publicBudgetGiven")
        emergencyFoodGiven = ZoneKeyIn("emergencyFoodGiven")
        rebelManpower = ZoneKeyIn("rebelManpower")
        privateDebt = ZoneKeyIn("privateDebt")
        taxDebt = ZoneKeyIn("taxDebt")
        workerApartmentPoints = ZoneKeyIn("workerApartmentPoints")
        socialHousingPoints = ZoneKeyIn("socialHousingPoints")
        tempExposurePopLoss = ZoneKeyIn("tempExposurePopLoss")
        tempExposureWorkerLoss = ZoneKeyIn("tempExposureWorkerLoss")
        tempExposureFreeFolkLoss = ZoneKeyIn("tempExposureFreeFolkLoss")

        ' Stocks and limits come from the items of the location locNr. Each one is 0 when the
        ' location or its item list is missing.
        water = ItemIn(5)
        food = ItemIn(7)
        recruits = ItemIn(9)
        maxEnergy = ItemIn(16)
        maxAmmo = ItemIn(17)
        maxFuel = ItemIn(18)
        maxFood = ItemIn(19)
        maxWater = ItemIn(20)
        maxIP = ItemIn(22)

        ' Keeps the privateFood value from before the phases run, so later code can compare
        ' against it.
        orig_privateFood = privateFood
        ' Share of the workers that have an apartment, in percent.
        workerHousingMod = 0
        ' The worker check keeps an empty zone from dividing by zero. For example, 150 apartment
        ' points for 200 workers gives 75, and 1 point for 3 workers gives 33.
        If worker > 0 Then workerHousingMod = CInt(workerApartmentPoints * 100 / worker)
        foodConsumed = 0
    End Sub

    ''' <summary>
    ''' Stores the changed values back: zone keys, the zone culture, the location stocks and
    ''' limits, and the regime keys (for regimeId, or with -1 for the regime Input read them from).
    ''' </summary>
    Public Sub Output(ByVal regimeId As Integer)
        Dim keyRegime As Integer

        ' Credits and moralityScore go back to the regime they were read from unless a regime id
        ' is given. An unchanged value is still skipped, even when the target regime differs from
        ' the one it was read from.
        keyRegime = regimeKeyId
        If regimeId > -1 Then keyRegime = regimeId
        RegimeKeyOut(keyRegime, "credits", regimeCredits)
        RegimeKeyOut(keyRegime, "moralityScore", moralityScore)
        RegimeKeyOut(virtusRegimeId, "virtus", virtus)

        ' The culture is written when it was never recorded, as when Input has not run, or when a
        ' phase changed it.
        If inputValues.FindNr("zoneCultureId") = -1 Or inputValues.FindWeight("zoneCultureId") <> zoneCultureId Then
            game.Data.StringListObj(slotZones).SetData(0, zoneId, 9, zoneCultureId, False)
        End If

        ' The key names here must match those in Input exactly. A misspelled key has no recorded
        ' value, so it would always be written, under the wrong name.
        ZoneKeyOut("pop", pop)
        ZoneKeyOut("worker", worker)
        ZoneKeyOut("freeFolk", freeFolk)
        ZoneKeyOut("unrest", unrest)
        ZoneKeyOut("danger", danger)
        ZoneKeyOut("fear", fear)
        ZoneKeyOut("workerHapiness", workerHapiness)
        ZoneKeyOut("popHapiness", popHapiness)
        ZoneKeyOut("popLoyalty", popLoyalty)
        ZoneKeyOut("popCredits", popCredits)
        ZoneKeyOut("privateFood", privateFood)
        ZoneKeyOut("privateWater", privateWater)
        ZoneKeyOut("city", city)
        ZoneKeyOut("dynasty", dynasty)
        ZoneKeyOut("cas", cas)
        ZoneKeyOut("culture", culture)
        ZoneKeyOut("education", education)
        ZoneKeyOut("entertainment", entertainment)
        ZoneKeyOut("health", health)
        ZoneKeyOut("security", security)
        ZoneKeyOut("qol", qol)
        ZoneKeyOut("qol_security", qol_security)
        ZoneKeyOut("qol_health", qol_health)
        ZoneKeyOut("qol_education", qol_education)
        ZoneKeyOut("qol_entertainment", qol_entertainment)
        ZoneKeyOut("qol_luxury", qol_luxury)
        ZoneKeyOut("militancy", militancy)
        ZoneKeyOut("militiaManpower", militiaManpower)
        ZoneKeyOut("militiaEquipment", militiaEquipment)
        ZoneKeyOut("occupationMode", occupationMode)
        ZoneKeyOut("administrativeStrain", administrativeStrain)
        ZoneKeyOut("popPoints", popPoints)
        ZoneKeyOut("workerPoints", workerPoints)
        ZoneKeyOut("privateCreditsGrowth", privateCreditsGrowth)
        ZoneKeyOut("privateAssetIncome", privateAssetIncome)
        ZoneKeyOut("hiddenEconomyIncome", hiddenEconomyIncome)
        ZoneKeyOut("sellingFoodIncome", sellingFoodIncome)
        ZoneKeyOut("BuyingPopExpenses", BuyingPopExpenses)
        ZoneKeyOut("buyingLuxuriesExpenses", buyingLuxuriesExpenses)
        ZoneKeyOut("buyingLuxuriesExpensesForWorkers", buyingLuxuriesExpensesForWorkers)
        ZoneKeyOut("buyingFoodExpenses", buyingFoodExpenses)
        ZoneKeyOut("BuyingAssetsExpenses", BuyingAssetsExpenses)
        ZoneKeyOut("netPrivateIncome", netPrivateIncome)
        ZoneKeyOut("debtExpenses", debtExpenses)
        ZoneKeyOut("workerSalaryNeed", workerSalaryNeed)
        ZoneKeyOut("workerSalaryGiven", workerSalaryGiven)
        ZoneKeyOut("workerSalaryBuyFood", workerSalaryBuyFood)
        ZoneKeyOut("colonistBonus", colonistBonus)
        ZoneKeyOut("recruitBonus", recruitBonus)
        ZoneKeyOut("publicBudgetGiven", publicBudgetGiven)
        ZoneKeyOut("emergencyFoodGiven", emergencyFoodGiven)
        ZoneKeyOut("rebelManpower", rebelManpower)
        ZoneKeyOut("privateDebt", privateDebt)
        ZoneKeyOut("taxDebt", taxDebt)
        ZoneKeyOut("workerApartmentPoints", workerApartmentPoints)
        ZoneKeyOut("socialHousingPoints", socialHousingPoints)
        ZoneKeyOut("tempExposurePopLoss", tempExposurePopLoss)
        ZoneKeyOut("tempExposureWorkerLoss", tempExposureWorkerLoss)
        ZoneKeyOut("tempExposureFreeFolkLoss", tempExposureFreeFolkLoss)

        ' Limits are written the same way as stocks. Item ids and fields must pair up as they do
        ' in Input.
        ItemOut(5, water)
        ItemOut(7, food)
        ItemOut(9, recruits)
        ItemOut(16, maxEnergy)
        ItemOut(17, maxAmmo)
        ItemOut(18, maxFuel)
        ItemOut(19, maxFood)
        ItemOut(20, maxWater)
        ItemOut(22, maxIP)
    End Sub

    ''' <summary>
    ''' A zone key lives in the row whose first two columns hold zoneId and the key name; its value
    ''' is in column 2.
    ''' </summary>
    Private Function ZoneKeyIn(ByVal key As String) As Integer
        Dim value As Integer
        ' CInt(Val(...)) turns the stored text into a whole number.
        value = CInt(Val(game.Data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, key, 2)))
        ' The value is recorded by key name alone, so two keys with the same name would share one
        ' entry.
        inputValues.Add(key, value)
        Return value
    End Function

    Private Sub ZoneKeyOut(ByVal key As String, ByVal value As Integer)
        ' Only a recorded key whose value is unchanged is skipped. A key that was never read is
        ' always written.
        If inputValues.FindNr(key) > -1 AndAlso inputValues.FindWeight(key) = value Then Exit Sub
        game.Data.StringListObj(slotZoneKeys).SetData2(0, zoneId, 1, key, 2, value, True)
    End Sub

    ''' <summary>
    ''' This reads the same way as ZoneKeyIn, but from the regime key list, with the regime id in
    ''' column 0.
    ''' </summary>
    Private Function RegimeKeyIn(ByVal regimeId As Integer, ByVal key As String) As Integer
        Dim value As Integer
        value = CInt(Val(game.Data.StringListObj(slotRegimeKeys).GetData2(0, regimeId, 1, key, 2)))
        ' Recorded in the same list as the zone keys, so a regime key must not share a name with a
        ' zone key.
        inputValues.Add(key, value)
        Return value
    End Function

    Private Sub RegimeKeyOut(ByVal regimeId As Integer, ByVal key As String, ByVal value As Integer)
        ' There is no regime row to write to for an id below 1, so nothing is stored.
        If regimeId < 1 Then Exit Sub
        ' The comparison is against the value read by the last Input, under this key name.
        If inputValues.FindNr(key) > -1 AndAlso inputValues.FindWeight(key) = value Then Exit Sub
        game.Data.StringListObj(slotRegimeKeys).SetData2(0, regimeId, 1, key, 2, value, True)
    End Sub

    ''' <summary>
    ''' Returns the weight of itemId in the items of location locNr, and 0 when there is no such
    ''' location or item list.
    ''' </summary>
    Private Function ItemIn(ByVal itemId As Integer) As Integer
        Dim value As Integer
        value = 0
        If locNr > -1 AndAlso locNr <= game.Data.LocCounter Then
            If Not IsNothing(game.Data.LocObj(locNr).items) Then
                value = game.Data.LocObj(locNr).items.list.FindWeight(itemId, -1, -1, -1, -1, -1)
            End If
        End If
        ' Recorded as item plus the id, for example item7, so stock values never clash with zone
        ' or regime key names.
        inputValues.Add("item" & itemId.ToString, value)
        Return value
    End Function

    Private Sub ItemOut(ByVal itemId As Integer, ByVal value As Integer)
        ' The same location range check as in ItemIn, so a location that was never set is never
        ' written.
        If locNr < 0 OrElse locNr > game.Data.LocCounter Then Exit Sub
        ' Compared before the clamp below. A stock read as 0 that fell to -5 counts as changed and
        ' is written as 0.
        If inputValues.FindNr("item" & itemId.ToString) > -1 AndAlso inputValues.FindWeight("item" & itemId.ToString) = value Then Exit Sub
        ' A location without items gets an empty item list before the first write.
        If IsNothing(game.Data.LocObj(locNr).items) Then game.Data.LocObj(locNr).items = New ItemList
        ' Negative values are stored as 0.
        If value < 0 Then value = 0
        ' The removeWeight0orLower call right after each write means a stock set to 0 does not
        ' stay in the list as an entry with weight 0.
        game.Data.LocObj(locNr).items.list.Add(itemId, value, 0, 0, 0, 0, 0, True, False)
        game.Data.LocObj(locNr).items.list.removeWeight0orLower()
    End Sub
End Class
