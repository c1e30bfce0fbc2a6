' Runs the AI trade market on string lists found by key in the "SE_Data", "SE_Random" and
' "SE_Trade" tables. Both methods read and write the stockpile list (SE_Trade key 254).
' TradeAiMarket first walks the port list and removes a capped share of several goods from each
' qualifying port's stockpile, sized by the population of the facilities tied to that port and,
' when a flag is set, by tech level. It then walks the region list, scores each owned region's
' river and sea access on the map, and adds that score to good 5 of the linked stockpile, up to a
' ceiling. TradeReserveShop splits every stockpile row's two amounts 85/15, working on whatever
' state the stockpile list holds when it is called.
Partial Public Class EventRelatedClass
	
	Sub TradeAiMarket()
		Dim FacID As Integer
		Dim RegID As Integer
		Dim x As Integer
		Dim CatID As Integer
		Dim MarketListID As String = "SE_Data"
		Dim iR As Integer
		Dim iC As Integer
		Dim iX As Integer
		Dim MarketLoops As Integer
		Dim PopID As Integer
		Dim GoodsHeadID As String = "SE_Trade"
		Dim FacilityListID As Integer
		Dim TradeStockpileID As Integer
		Dim FacHeadID As Integer
		Dim FacportsHeadID As Integer
		Dim regionheadid As Integer
		Dim IsInputUrban As Integer
		Dim DataCatHeadID As Integer
		Dim HarbourNeutralFacID As Integer
		Dim tvar As Integer
		Dim RandomListHeadID As Integer
		Dim Survivor As Integer
		Dim PopListHeadID As Integer

		' Both methods resolve the same keys (123, 160, 157 and 251–254) to list indexes, so a key
		' changed here must also change in TradeReserveShop.
		CatID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 123, 0, 0))
		DataCatHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 160, 0, 0))
		regionheadid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 157, 0, 0))
		FacilityListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 251, 0, 0))
		FacportsHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 252, 0, 0))
		FacHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 253, 0, 0))
		TradeStockpileID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 254, 0, 0))
		IsInputUrban = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 148, 0, 0))
		HarbourNeutralFacID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 144, 0, 0))
		tvar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 147, 0, 0))
		Survivor = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 146, 0, 0))
		PopListHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 210, 0, 0))
		RandomListHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
		Dim regionpositionheadid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 400, 0, 0))

		Dim RegID2 As Integer
		Dim TempValue As Integer
		Dim Trade_Hash As Integer
		Dim HarbourTradeValue As Integer
		Dim TradeValue As Integer
		Dim StockpileNow As Integer
		Dim HarbFacID As Integer
		' Pass one: each port row gives a facility (column 0). The owner is read from column 8 of
		' the region-list row for the linked facility, which is the same column pass two reads as
		' a region's owner.
		For iR = 0 To game.Data.StringListObj(FacportsHeadID).Length
			FacID = CInt(Val(game.Data.StringListObj(FacportsHeadID).Data(iR, 0)))
			RegID = CInt(Val(game.Data.StringListObj(FacportsHeadID).Data(iR, 1)))
			HarbFacID = CInt(Val(game.Data.StringListObj(FacHeadID).GetData(1, FacID, 0)))
			RegID2 = CInt(Val(game.Data.StringListObj(CatID).GetData(0, HarbFacID, 8)))
			' A port whose looked-up owner is not positive is skipped and loses no goods.
			If RegID2 > 0 Then
				Trade_Hash = CInt(Val(game.Data.StringListObj(RandomListHeadID).GetData(0, RegID2, 1)))
				HarbourTradeValue = 1
				MarketLoops = 0
				PopID = 0
				' Counts the FacHeadID rows whose column 1 names this port, and adds up the "pop"
				' and "freefolk" values of the facility in column 0 of each one.
				For iC = 0 To game.Data.StringListObj(FacHeadID).Length
					iX = CInt(Val(game.Data.StringListObj(FacHeadID).Data(iC, 0)))
					TempValue = CInt(Val(game.Data.StringListObj(FacHeadID).Data(iC, 1)))
					If TempValue = FacID Then
						MarketLoops += 1
						PopID += CInt(Val(game.Data.StringListObj(DataCatHeadID).GetData2(0, iX, 1, "pop", 2)))
						PopID += CInt(Val(game.Data.StringListObj(DataCatHeadID).GetData2(0, iX, 1, "freefolk", 2)))
					End If
				Next iC
				' Tech level replaces the base value 1 only when the owner's value in the random
				' list is exactly 1. Otherwise the tiered goods below stay locked.
				If Trade_Hash = 1 Then
					HarbourTradeValue = CInt(Val(game.Data.StringListObj(PopListHeadID).GetData2(0, RegID2, 1, "techLevel", 2)))
				End If
				If PopID > 0 Then
					PopID = PopID
				End If
				' Turns population into the per-good cap. For example, 660 people over 3
				' facilities give 660/66 = 10, plus 3*2 = 6, for a cap of 16. CInt rounds halves
				' to even, so 33 people give 0 before the facility bonus.
				PopID = CInt(PopID / 66) + (MarketLoops * 2)
				StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 7, 2)))
				' Each good loses at most 3% of its stock, floored, and never more than its cap.
				' Stock 1000 with cap 16 loses min(30, 16) = 16, and stock 100 loses 3. Goods 2
				' and 1 use half the cap, so they lose at most 8 each here.
				TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), PopID)
				StockpileNow -= TradeValue
				game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 7, 2, StockpileNow, False)
				StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 2, 2)))
				TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), CInt(Math.Floor(PopID / 2)))
				StockpileNow -= TradeValue
				game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 2, 2, StockpileNow, False)
				StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 1, 2)))
				TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), CInt(Math.Floor(PopID / 2)))
				StockpileNow -= TradeValue
				game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 1, 2, StockpileNow, False)
				StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 5, 2)))
				TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), PopID)
				StockpileNow -= TradeValue
				game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 5, 2, StockpileNow, False)
				' Higher tech levels unlock more goods with smaller caps: 4 adds good 3 at 33% and
				' 5 adds good 13 at 20%. The tests are separate, so each level also gets the goods
				' of the levels below it.
				If HarbourTradeValue >= 4 Then
					StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 3, 2)))
					TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), CInt(Math.Floor(PopID * 0.33)))
					StockpileNow -= TradeValue
					game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 3, 2, StockpileNow, False)
				End If
				If HarbourTradeValue >= 5 Then
					StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 13, 2)))
					TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), CInt(Math.Floor(PopID * 0.2)))
					StockpileNow -= TradeValue
					game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 13, 2, StockpileNow, False)
				End If
				If HarbourTradeValue >= 6 Then
					' Goods 14 and 4 are taken only on a random roll (50% and 33% per call), so
					' their drain varies between calls even with the same inputs.
					If DrawMod.RandyNumber.Next(0, 100) < 50 Then
						StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 14, 2)))
						TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), CInt(Math.Floor(PopID * 0.1)))
						StockpileNow -= TradeValue
						game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 14, 2, StockpileNow, False)
					End If
				End If
				If HarbourTradeValue >= 7 Then
					If DrawMod.RandyNumber.Next(0, 100) < 33 Then
						StockpileNow = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, FacID, 1, 4, 2)))
						TradeValue = Math.Min(CInt(Math.Floor(StockpileNow * 0.03)), CInt(Math.Floor(PopID * 0.1)))
						StockpileNow -= TradeValue
						game.Data.StringListObj(TradeStockpileID).SetData2(0, FacID, 1, 4, 2, StockpileNow, False)
					End If
				End If
			End If
		Next iR
		Dim dice As Integer
		Dim ZoneMod As Integer
		Dim RegTechLevel As Integer
		Dim RegOption As Integer
		Dim RegWrec As Integer
		Dim RiverTradeMod As Integer
		Dim SeaTradeMod As Integer
		Dim RiverCorrid As Boolean
		Dim RiverRock As Integer
		Dim RiverSmallSea As Boolean
		Dim RiverTwo As Boolean
		Dim RiverTradeHub As Boolean
		Dim seaxa As Boolean
		Dim SeaSmall As Boolean
		Dim RandomGlobalsListID As Integer
		Dim RegVar As Integer
		Dim RegionID As Integer
		Dim TradeZone As Integer
		Dim loc As Integer
		' Pass two: dice is read from row 84 of the random globals list. Waterways are scanned
		' only when it is below 1; otherwise every access flag stays False.
		RandomGlobalsListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
		dice = CInt(Val(game.Data.StringListObj(RandomGlobalsListID).GetData(0, 84, 2)))
		RegVar = DrawMod.TGame.Data.FindLibVar("Zones", MarketListID)

		' RegID is reused. It first holds the region's owner from column 8, which is replaced by
		' the regime holding the hex of the location in column 6. Once that owner is known to be
		' positive, it holds the trade amount being built.
		For x = 0 To game.Data.StringListObj(CatID).Length
			RegionID = CInt(Val(game.Data.StringListObj(CatID).Data(x, 0)))
			ZoneMod = CInt(Val(game.Data.StringListObj(CatID).Data(x, 13)))

			RegID = CInt(Val(game.Data.StringListObj(CatID).Data(x, 8)))
			loc = CInt(Val(game.Data.StringListObj(CatID).Data(x, 6)))
			' A location ID that resolves to -1, or a hex with regime 0, leaves the column 8 owner
			' in place.
			TempValue = game.HandyFunctionsObj.GetLocationByID(loc)
			If TempValue > -1 Then
				If game.Data.MapObj(0).HexObj(game.Data.LocObj(TempValue).X, game.Data.LocObj(TempValue).Y).Regime > 0 Then
					RegID = game.Data.RegimeObj(game.Data.MapObj(0).HexObj(game.Data.LocObj(TempValue).X, game.Data.LocObj(TempValue).Y).Regime).id
				End If
			End If
			RegTechLevel = 0
			If RegID > 0 Then
				RegTechLevel = CInt(Val(game.Data.StringListObj(RandomListHeadID).GetData(0, RegID, 1)))
			End If
			' Regions without a positive owner get no trade income.
			If RegID > 0 Then
				RegID = 0
				RiverRock = 0
				SeaTradeMod = 0
				RiverTradeMod = 0
				RiverCorrid = False
				RiverSmallSea = False
				RiverTwo = False
				RiverTradeHub = False
				seaxa = False
				SeaSmall = False
				' Scans the whole map for each region: every hex whose "Zones" lib variable equals
				' this region's ID is checked on all six sides, so the cost grows with map size
				' times region count.
				If dice < 1 Then
					For iR = 0 To game.Data.MapObj(0).MapWidth
						For iC = 0 To game.Data.MapObj(0).MapHeight
							TradeZone = DrawMod.TGame.Data.MapObj(0).HexObj(iR, iC).GetHexLibVarValue(RegVar)
							If TradeZone = RegionID Then

								For iX = 1 To 6
									Dim tTradeP As Coordinate = game.HandyFunctionsObj.HexNeighbour(iR, iC, 0, iX)
									If tTradeP.onmap = True Then
										FacID = game.Data.MapObj(0).HexObj(tTradeP.x, tTradeP.y).LandscapeType

										' Keeps the highest sea water modifier of any on-map
										' neighbour, whether or not that neighbour is sea.
										TempValue = GetHexSeaWaterMod(tTradeP.x, tTradeP.y).moddy
										If TempValue > SeaTradeMod Then
											SeaTradeMod = TempValue
										End If
										' TradeZone equals RegionID here, so a positive region ID
										' sets seaxa, and SeaSmall is set only for a non-positive
										' region ID.
										If game.Data.LandscapeTypeObj(FacID).IsSea Then
											If TradeZone > 0 Then
												seaxa = True
											Else
												SeaSmall = True
											End If
										End If
									End If
									' River types are read for every side, even when the neighbour
									' is off the map. Types 0 to 3 each set one flag, and any type
									' above -1 lets the hex's river water modifier raise the
									' maximum.
									If game.Data.MapObj(0).HexObj(iR, iC).RiverType(iX - 1) = 3 Then
										RiverTradeHub = True
									End If
									If game.Data.MapObj(0).HexObj(iR, iC).RiverType(iX - 1) = 2 Then
										RiverTwo = True
									End If
									If game.Data.MapObj(0).HexObj(iR, iC).RiverType(iX - 1) = 1 Then
										RiverSmallSea = True
									End If
									If game.Data.MapObj(0).HexObj(iR, iC).RiverType(iX - 1) = 0 Then
										RiverCorrid = True
									End If
									If game.Data.MapObj(0).HexObj(iR, iC).RiverType(iX - 1) > -1 Then
										TempValue = GetHexRiverWaterMod(iR, iC).moddy
										If TempValue > RiverTradeMod Then
											RiverTradeMod = TempValue
										End If
									End If
								Next iX
							End If
						Next iC
					Next iR


				End If
				' For a designer value below 186, both modifiers are fixed at 100 and the measured
				' values are ignored.
				If CInt(Val(game.Data.Designer)) < 186 Then
					RiverTradeMod = 100
					SeaTradeMod = 100
				End If
				' Each flag adds a fixed base scaled by its modifier: corridor 1000, type 1 and
				' each sea flag 500, type 2 300, hub 200. With full modifiers, corridor plus sea
				' gives 1000 + 500 = 1500.
				If RiverCorrid = True Then
					RegID = RegID + CInt(1000 * RiverTradeMod / 100)
				End If
				If RiverSmallSea = True Then
					RegID = RegID + CInt(500 * RiverTradeMod / 100)
				End If
				If RiverTwo = True Then
					RegID = RegID + CInt(300 * RiverTradeMod / 100)
				End If
				If seaxa = True Then
					RegID = RegID + CInt(500 * SeaTradeMod / 100)
				End If
				If SeaSmall = True Then
					RegID = RegID + CInt(500 * SeaTradeMod / 100)
				End If
				If RiverTradeHub = True Then
					RegID = RegID + CInt(200 * RiverTradeMod / 100)
				End If
				' Round 1 turn 2 gets a one-off boost: waterway income times 8 and ZoneMod times
				' 4, before the general doubling.
				If game.Data.Round = 1 And game.Data.Turn = 2 Then
					RegID = RegID * 8
					ZoneMod = ZoneMod * 4
				End If
				' Doubles the amount, then adds ZoneMod/8, never negative. For example, 1500
				' becomes 3000, and a ZoneMod of 80 adds 10 for 3010.
				RegID = RegID * 2
				RegID = RegID + Math.Max(0, CInt(ZoneMod / 8))
				' The target stockpile comes from FacHeadID keyed by region ID, column 1. If that
				' target's port-list column 2 is 1, 2000 scaled by the sea modifier is added after
				' the doubling, so this bonus is not doubled.
				RegOption = CInt(Val(game.Data.StringListObj(FacHeadID).GetData(0, RegionID, 1)))
				RegWrec = CInt(Val(game.Data.StringListObj(FacportsHeadID).GetData(0, RegOption, 2)))
				If RegWrec = 1 Then
					RegID = RegID + CInt(2000 * SeaTradeMod / 100)
				End If
				If RegOption = 21 Then
					RegOption = RegOption
				End If
				If RegOption = 17 Then
					RegOption = RegOption
				End If
				' Only good 5 gets income. The ceiling is four times the row's column 6 value plus
				' 25000. For example, column 6 of 1000 gives 29000, and stock of 28000 plus 3010
				' is cut to 29000.
				If RegOption > 0 Then
					TempValue = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, RegOption, 1, 5, 2)))
					TradeValue = CInt(Val(game.Data.StringListObj(TradeStockpileID).GetData2(0, RegOption, 1, 5, 6)))
					TradeValue = TradeValue * 4
					TradeValue = TradeValue + 25000
					' A stock already at or above the ceiling is left unchanged rather than
					' reduced.
					If TempValue < TradeValue Then
						TempValue += RegID
						If TempValue > TradeValue Then
							TempValue = TradeValue
						End If
						game.Data.StringListObj(TradeStockpileID).SetData2(0, RegOption, 1, 5, 2, TempValue, True)
					End If
				End If
			End If
		Next x
	End Sub
	''' <summary>
	''' Re-splits each stockpile row's column 2 and column 3 amounts into about 85% and 15% of their
	''' total.
	''' </summary>
	Sub TradeReserveShop()
		Dim TradeRegID As Integer
		Dim CatID As Integer
		Dim iR As Integer
		Dim iC As Integer
		Dim Temp As Integer
		Dim TempValue2 As Integer
		Dim MarketListID As String = "SE_Data"
		Dim TradeStockpileID As Integer
		Dim regionheadid As Integer
		Dim DataCatHeadID As Integer
		Dim GoodsHeadID As String = "SE_Trade"
		Dim FacilityListID As Integer
		Dim FacHeadID As Integer
		Dim EndList As Integer
		Dim catcost As Integer
		Dim catinout As Integer
		Dim FacportsHeadID As Integer
		CatID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 123, 0, 0))
		DataCatHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 160, 0, 0))
		regionheadid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MarketListID, 157, 0, 0))
		FacilityListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 251, 0, 0))
		FacportsHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 252, 0, 0))
		FacHeadID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 253, 0, 0))
		TradeStockpileID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GoodsHeadID, 254, 0, 0))
		For iR = 0 To game.Data.StringListObj(TradeStockpileID).Length
			TradeRegID = CInt(Val(game.Data.StringListObj(TradeStockpileID).Data(iR, 0)))
			iC = CInt(Val(game.Data.StringListObj(TradeStockpileID).Data(iR, 1)))
			Temp = CInt(Val(game.Data.StringListObj(TradeStockpileID).Data(iR, 2)))
			catcost = CInt(Val(game.Data.StringListObj(TradeStockpileID).Data(iR, 3)))
			If TradeRegID = 23 And iC = 7 Then
				TradeRegID = TradeRegID
			End If
			' Both parts are rounded with CInt, which rounds halves to even: a total of 10 gives
			' 8.5 → 8 and 1.5 → 2.
			TempValue2 = Temp + catcost
			catinout = CInt(TempValue2 * 0.85)
			EndList = CInt(TempValue2 * 0.15)
			' A shortfall after rounding goes to column 2, so the row's total is kept.
			If catinout + EndList < TempValue2 Then
				catinout += (TempValue2 - (catinout + EndList))
			End If
			' A small positive total still puts one unit in column 3: a total of 3 first splits as
			' 3 and 0, then becomes 2 and 1.
			If catinout > 0 And EndList = 0 Then
				catinout -= 1
				EndList = 1
			End If
			game.Data.StringListObj(TradeStockpileID).Data(iR, 2) = catinout.ToString
			game.Data.StringListObj(TradeStockpileID).Data(iR, 3) = EndList.ToString
		Next iR
	End Sub
End Class
