Imports System.Runtime.Serialization

Partial Public Class DataClass
    Implements ISerializable

    ''' <summary>
    ''' Rebuilds a DataClass from a SerializationInfo in a fixed order. It runs the version and
    ''' product tests first, then reads the map, stringlists, type tables, units and other
    ''' collections, then the scalar settings, and last the conversions that depend on the saved
    ''' version. Fields read with a bare info.Get call are required: a missing entry throws and
    ''' aborts the whole load. Each Try block instead supplies a default, so older saves that lack
    ''' that entry still load.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        'Deserialization constructor.
        se1_earlyCinematicsLogin = 0

        'Normal deserialization
        Version = info.GetInt32("Version")
        ' A file written without a Product entry makes GetInt32 throw. The handler records -1,
        ' which the product test below treats as a mismatch.
        Try
            Product = info.GetInt32("Product")
        Catch ex As Exception
            Product = -1
        End Try

        'Test for right product and correct previous versions

        Dim TestProduct As Integer = 0 '0 = ignore

        ' TestProduct is fixed at 6 just before its first use, so of the branches below only the
        ' TestProduct = 6 test can reject a file. The others compare against 0 to 5 and 7 and are
        ' skipped. A file therefore passes only if its Product is exactly 6, and a file whose
        ' Product was read as -1 fails.
        TestProduct = 6
        ' With TGame.SuperAdminRights set, every product test is skipped, and a file of any
        ' product, including one read as -1, keeps loading.
        If TGame.SuperAdminRights = True Then
            'Nothing
        Else

            If TestProduct = 0 Then
                'Nothing
            End If

            If TestProduct = 1 Or TestProduct = 3 Then
                If Product <> TestProduct Then
                    ' End terminates the application instead of throwing, so the caller never
                    ' receives a partly built object, and none of the reads below run for a
                    ' rejected file.
                    MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End
                End If
            End If

            If TestProduct = 2 Then
                ' In the TestProduct 2 case, product 0 or 1 files below version 185 are relabelled
                ' as product 2 rather than rejected. For example, a product 1 file at version 180
                ' continues with Product = 2, while the same file at version 185 ends the
                ' application.
                If Product = 1 Or Product = 0 Then
                    If Version >= 185 Then
                        MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                        End
                    Else
                        Product = 2
                    End If
                End If
            End If

            If TestProduct = 4 Then
                If Product <> 4 Then
                    MsgBox("This file might have the propper file extension but is not a real DC3 file. This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End
                End If
            End If

            If TestProduct = 5 Then
                If Product <> 5 Then
                    MsgBox("This file have the propper file extension but is not a real DCX file. This file could not be loaded. We have to Quit the application due to this.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End
                End If
            End If

            If TestProduct = 6 Then
                If Product <> 6 Then
                    MsgBox("This file have the propper file extension but is not a real DC4 file. This file could not be loaded. We have to Quit the application due to this.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End
                End If
            End If

            If TestProduct = 7 Then
                If Product <> 7 Then
                    MsgBox("This file have the propper file extension but is not a real SE1 file. This file could not be loaded. We have to Quit the application due to this.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End
                End If
            End If
        End If

        ' A newer file only raises a warning, and loading carries on. The version shown is the
        ' saved number minus CONSTVERSIONDISPLAYMINUS. Nothing in this constructor rejects a file
        ' for being older than the current version.
        If Version > CONSTVERSION Then
            MsgBox("You are loading a scenario or saved game made with version " + Str(Version - CONSTVERSIONDISPLAYMINUS) + ". Your version is " + Str(LandscapeGroup1) + ". This could cause errors. You are advised to upgrade to the latest version of this Decisive Campaigns : Ardennes.", , "You should upgrade to the latest version!")
        End If


        ' The version gates below test TGame.Data.Version rather than the local Version field, so
        ' this copy has to happen before the map section is read.
        TGame.Data.Version = Version
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Turn = info.GetInt32("Turn")
        StepNr = info.GetInt32("StepNr")
        Round = info.GetInt32("Round")

        'Load Maps
        If TGame.Data.Version < 181 Then
            ' For saves before version 181, the multi-map layout is tried first. If any read
            ' inside it fails, including a missing MapCounter or MapObj, the catch rebuilds a
            ' single map from the older flat HexObj layout instead.
            Try
                MapCounter = info.GetInt32("MapCounter")

                If MapCounter > -1 Then
                    ' The ReDim only gives MapObj a typed, non-Nothing value so that
                    ' MapObj.GetType() on the next line can name the array type for GetValue. The
                    ' deserialized array then replaces it whole, so the saved length wins. A
                    ' counter of -1 still gets a one-element array for the same reason.
                    ReDim MapObj(MapCounter)
                Else
                    ReDim MapObj(0)
                End If
                MapObj = DirectCast(info.GetValue("MapObj", MapObj.GetType()), MapClass())

                ' Width and height are optional in this path. If either is missing, both fall back
                ' to 0, but the maps already read are kept.
                Try
                    MapWidth = info.GetInt32("MapWidth")
                    MapHeight = info.GetInt32("MapHeight")

                    TGame.Data.MapWidth = MapWidth
                    TGame.Data.MapHeight = MapHeight
                Catch
                    MapWidth = 0
                    MapHeight = 0
                End Try

            Catch '' Old version earlier then 1.81
                ' Old single-map format: MapCounter becomes 0, and one MapClass is built from the
                ' flat width, height and hex array. Unlike the multi-map path, MapWidth and
                ' MapHeight are required here, and a missing one throws out of the constructor.
                MapCounter = 0

                ReDim MapObj(0)

                MapWidth = info.GetInt32("MapWidth")
                MapHeight = info.GetInt32("MapHeight")
                Try
                    ' The loop flag is stored as an integer in these files, so any non-zero value
                    ' means looping, and a missing entry means no looping.
                    MapLoop = (info.GetInt32("MapLoop") <> 0)
                Catch
                    MapLoop = False
                End Try

                TGame.Data.MapWidth = MapWidth
                TGame.Data.MapHeight = MapHeight

                MapObj(0) = New MapClass(0, RegimeCounter, MapWidth, MapHeight)

                ' The ReDim sizes the hex grid from the loaded width and height, but the next line
                ' replaces it with whatever grid the file holds. The cast takes its type from the
                ' HexObj in scope, which therefore has to hold a HexClass(,) instance at this
                ' point.
                ReDim MapObj(0).HexObj(MapWidth, MapHeight)

                MapObj(0).HexObj = DirectCast(info.GetValue("HexObj", HexObj.GetType()), HexClass(,))
                MapObj(0).Name = "Default Map"
                MapObj(0).MapLoop = MapLoop
                MapObj(0).MapWidth = MapWidth
                MapObj(0).MapHeight = MapHeight
            End Try
        Else
            ' From version 181 on, width and height come first and the map array is required. No
            ' fallback is tried, so a missing entry aborts the load.
            MapWidth = info.GetInt32("MapWidth")
            MapHeight = info.GetInt32("MapHeight")

            TGame.Data.MapWidth = MapWidth
            TGame.Data.MapHeight = MapHeight

            MapCounter = info.GetInt32("MapCounter")

            If MapCounter > -1 Then
                ReDim MapObj(MapCounter)
            Else
                ReDim MapObj(0)
            End If
            MapObj = DirectCast(info.GetValue("MapObj", MapObj.GetType()), MapClass())
        End If

        ' Collecting garbage and pumping pending window messages between the large array reads
        ' keeps memory from building up and lets the window respond during a long load. The same
        ' pair recurs after each heavy section below.
        GC.Collect()
        Application.DoEvents()


        ShrowdOn = info.GetBoolean("ShrowdOn")
        FOWOn = info.GetBoolean("FOWOn")
        ' A save without this flag gets True while it is still at round 0 and False once play has
        ' started. For example, a save at Round 3 loads with uncertainty off, and a fresh scenario
        ' at Round 0 loads with it on.
        Try
            UncertaintyOn = info.GetBoolean("UncertaintyOn")
        Catch ex As Exception
            If Round > 0 Then
                UncertaintyOn = False
            Else
                UncertaintyOn = True
            End If
        End Try
        ResMod = info.GetInt32("ResMod")

        ' Before version 158 the stringlist block may be missing entirely. In that case the
        ' counter becomes -1, the ID counter 0 and the array a single empty slot. From 158 on, all
        ' three entries are required.
        If TGame.Data.Version < 158 Then
            Try
                StringListCounter = info.GetInt32("StringListCounter")
                StringIDCounter = info.GetInt32("StringIDCounter")
                ReDim StringListObj(StringListCounter)
                StringListObj = DirectCast(info.GetValue("StringListObj", StringListObj.GetType()), StringListClass())
            Catch ''Stringlist before 1.58
                StringListCounter = -1
                StringIDCounter = 0

                ReDim StringListObj(0)
            End Try
        Else
            StringListCounter = info.GetInt32("StringListCounter")
            StringIDCounter = info.GetInt32("StringIDCounter")
            ReDim StringListObj(StringListCounter)
            StringListObj = DirectCast(info.GetValue("StringListObj", StringListObj.GetType()), StringListClass())
        End If

        GC.Collect()
        Application.DoEvents()


        LandscapeTypeCounter = info.GetInt32("LandscapeTypeCounter")

        ' This is the same typed-placeholder pattern as the map array. The ReDim exists so that
        ' GetType() has an instance, and the loaded array then replaces it at its saved length.
        If LandscapeTypeCounter > -1 Then
            ReDim LandscapeTypeObj(LandscapeTypeCounter)
        Else
            ReDim LandscapeTypeObj(0)
        End If
        LandscapeTypeObj = DirectCast(info.GetValue("LandscapeTypeObj", LandscapeTypeObj.GetType()), LandscapeTypeClass())

        RoadTypeCounter = info.GetInt32("RoadTypeCounter")

        If RoadTypeCounter > -1 Then
            ReDim RoadTypeObj(RoadTypeCounter)
        Else
            ReDim RoadTypeObj(0)
        End If

        RoadTypeObj = DirectCast(info.GetValue("RoadTypeObj", RoadTypeObj.GetType()), RoadTypeClass())

        RegimeCounter = info.GetInt32("RegimeCounter")

        If RegimeCounter > -1 Then
            ReDim RegimeObj(RegimeCounter)
        Else
            ReDim RegimeObj(0)
        End If
        GC.Collect()
        Application.DoEvents()


        RegimeObj = DirectCast(info.GetValue("RegimeObj", RegimeObj.GetType()), RegimeClass())

        UnitCounter = info.GetInt32("UnitCounter")

        If UnitCounter > -1 Then
            ReDim UnitObj(UnitCounter)
        Else
            ReDim UnitObj(0)
        End If
        UnitObj = DirectCast(info.GetValue("UnitObj", UnitObj.GetType()), UnitClass())

        SFCounter = info.GetInt32("SFCounter")

        If SFCounter > -1 Then
            ReDim SFObj(SFCounter)
        Else
            ReDim SFObj(0)
        End If
        GC.Collect()
        Application.DoEvents()

        SFObj = DirectCast(info.GetValue("SFObj", SFObj.GetType()), SFClass())

        SFTypeCounter = info.GetInt32("SFTypeCounter")

        If SFTypeCounter > -1 Then
            ReDim SFTypeObj(SFTypeCounter)
        Else
            ReDim SFTypeObj(0)
        End If
        SFTypeObj = DirectCast(info.GetValue("SFTypeObj", SFTypeObj.GetType()), SFTypeClass())

        ' MapLoop is read again, this time as a Boolean. In the pre-181 single-map path the map
        ' object already took the integer-based value, so this line changes only the DataClass
        ' field. A missing entry means False.
        Try
            MapLoop = info.GetBoolean("MapLoop")
        Catch ex As Exception
            MapLoop = False
        End Try

        GC.Collect()
        Application.DoEvents()

        StringCounter = info.GetInt32("StringCounter")

        'Added to allow for upload of old saves
        ReDim TempString(StringCounter)
        TempString = DirectCast(info.GetValue("TempString", TempString.GetType()), String())
        ' After loading, the tempstring array is widened to at least 1501 slots (0 to 1500), with
        ' the saved strings kept at the front. For example, a save with StringCounter 300 ends
        ' with StringCounter 1500, slots 0-300 taken from the file and slots 301-1500 holding
        ' Nothing.
        If StringCounter < 1500 Then StringCounter = 1500
        ReDim Preserve TempString(StringCounter)

        LocTypeCounter = info.GetInt32("LocTypeCounter")
        ' These counters have no -1 guard. With -1 the ReDim creates a zero-length array, which is
        ' still a typed instance for GetType(), and the file's array replaces it.
        ReDim LocTypeObj(LocTypeCounter)
        LocTypeObj = DirectCast(info.GetValue("LocTypeObj", LocTypeObj.GetType()), LocationTypeClass())

        LocCounter = info.GetInt32("LocCounter")
        ReDim LocObj(LocCounter)
        LocObj = DirectCast(info.GetValue("LocObj", LocObj.GetType()), LocationClass())

        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ' Cards are read only when the counter is 0 or more. With -1 the ActionCardObj entry is
        ' never requested, so the save may omit it, and the array is left as one empty slot.
        If ActionCardCounter > -1 Then
            ReDim ActionCardObj(ActionCardCounter)
            ActionCardObj = DirectCast(info.GetValue("ActionCardObj", ActionCardObj.GetType()), ActionCardClass())
        Else
            ReDim ActionCardObj(0)
        End If

        ItemTypeCounter = info.GetInt32("ItemTypeCounter")
        ReDim ItemTypeObj(ItemTypeCounter)
        ItemTypeObj = DirectCast(info.GetValue("ItemTypeObj", ItemTypeObj.GetType()), ItemTypeClass())

        PeopleCounter = info.GetInt32("PeopleCounter")
        ReDim PeopleObj(PeopleCounter)
        PeopleObj = DirectCast(info.GetValue("PeopleObj", PeopleObj.GetType()), PeopleClass())

        ' These arrays are cast through the field's current value, so GameSlot, GameSlotName and
        ' RegimeSlotName must already be non-Nothing arrays when this constructor runs, because
        ' GetType() on Nothing throws.
        GameSlot = DirectCast(info.GetValue("GameSlot", GameSlot.GetType()), Integer())
        GameSlotName = DirectCast(info.GetValue("GameSlotName", GameSlotName.GetType()), String())
        RegimeSlotName = DirectCast(info.GetValue("RegimeSlotName", RegimeSlotName.GetType()), String())

        RiverTypeCounter = info.GetInt32("RiverTypeCounter")
        ReDim RiverTypeObj(RiverTypeCounter)
        RiverTypeObj = DirectCast(info.GetValue("RiverTypeObj", RiverTypeObj.GetType()), RiverTypeClass())

        ' BridgeObj gets a single slot only so that GetType() has an instance. The loaded bridge
        ' array replaces it whatever its length.
        ReDim BridgeObj(0) 'tempory hack for NEW feature to work!
        BridgeObj = DirectCast(info.GetValue("BridgeObj", BridgeObj.GetType()), BridgeClass())

        GC.Collect()
        Application.DoEvents()

        ResearchCounter = info.GetInt32("ResearchCounter")
        If ResearchCounter > -1 Then
            ReDim ResearchObj(ResearchCounter)
        Else
            ReDim ResearchObj(0)
        End If
        ResearchObj = DirectCast(info.GetValue("ResearchObj", ResearchObj.GetType()), ResearchClass())

        ' Saves before version 182 go through this tolerant branch, where each block that may be
        ' missing gets its own default. From 182 on, the Else branch reads the same entries
        ' without fallbacks, so any missing one aborts the load.
        If TGame.Data.Version < 182 Then
            Try
                HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")
                If HistoricalUnitCounter > -1 Then
                    ReDim HistoricalUnitObj(HistoricalUnitCounter)
                Else
                    ReDim HistoricalUnitObj(0)
                End If
                HistoricalUnitObj = DirectCast(info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType()), HistoricalUnitClass())
            Catch
                HistoricalUnitCounter = -1
                ReDim HistoricalUnitObj(0)
            End Try

            ''Older version version 1.81
            Try
                HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")
            Catch
                HistoricalIDCounter = 0
            End Try

            ' A failure in any of the three area reads resets all three together, so AreaCounter,
            ' AreaObj and AreaIDCounter never mix file data with defaults.
            Try
                AreaCounter = info.GetInt32("AreaCounter")
                If AreaCounter > -1 Then
                    ReDim AreaObj(AreaCounter)
                Else
                    ReDim AreaObj(0)
                End If
                AreaIDCounter = info.GetInt32("AreaIDCounter")
                AreaObj = DirectCast(info.GetValue("AreaObj", AreaObj.GetType()), AreaClass())
            Catch
                AreaCounter = -1
                ReDim AreaObj(0)
                AreaIDCounter = 0

            End Try

            ' The fallback arrays are sized by Slotcounter, so their length follows that value
            ' rather than anything in the file. The integer arrays come out zeroed, while the
            ' small graphics arrays below are filled with -1 instead.
            Try

                RegimeSlotShow2 = DirectCast(info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType()), Integer())
            Catch ex As Exception
                'Missing data, just add a new slot
                ReDim RegimeSlotShow2(Slotcounter)
            End Try
            Try
                'Integer slots
                RegimeSlotNato = DirectCast(info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType()), Integer())
            Catch
                'Missing data, just add a new slot
                ReDim RegimeSlotNato(Slotcounter)
            End Try
            Try
                'Integer slots
                GameSlotNato = DirectCast(info.GetValue("GameSlotNato", GameSlotNato.GetType()), Integer())
            Catch
                'Missing data, just add a new slot
                ReDim GameSlotNato(Slotcounter)
            End Try

            Try

                RegimeSlotSmallGfx = DirectCast(info.GetValue("RegimeSlotSmallGfx", RegimeSlotSmallGfx.GetType()), Integer())
            Catch
                ReDim RegimeSlotSmallGfx(Slotcounter)
                For A As Integer = 0 To Slotcounter
                    RegimeSlotSmallGfx(A) = -1
                Next
            End Try
            Try
                'Integer slots
                GameSlotSmallGfx = DirectCast(info.GetValue("GameSlotSmallGfx", GameSlotSmallGfx.GetType()), Integer())
            Catch
                'Missing data, just add a new slot
                ReDim GameSlotSmallGfx(Slotcounter)
                For A As Integer = 0 To Slotcounter
                    GameSlotSmallGfx(A) = -1
                Next
            End Try

            'GameSlotShow is supported in all versions
            GameSlotShow = DirectCast(info.GetValue("GameSlotShow", GameSlotShow.GetType()), [Boolean]())
            ' When GameSlotShow2 is missing, the catch leaves the field holding whatever it had
            ' before this point.
            Try
                GameSlotShow2 = DirectCast(info.GetValue("GameSlotShow2", GameSlotShow2.GetType()), [Boolean]())
            Catch ex As Exception
                'Missing datan, just add a new slot
            End Try

            ' If this first attempt fails, the fallback reads Variants again with the same
            ' Integer() type. That retry succeeds only when the first failure came from
            ' VariantEvent; if Variants itself is missing, the exception from the retry leaves the
            ' constructor. A missing VariantEvent becomes ten entries of -1.
            Try
                'For Recently added Integer arrays
                Variants = DirectCast(info.GetValue("Variants", Variants.GetType()), Integer())
                VariantEvent = DirectCast(info.GetValue("VariantEvent", VariantEvent.GetType()), Integer())
            Catch
                Dim oldvariants As Integer() = New Integer(9) {}
                ReDim Variants(9)
                ReDim VariantEvent(9)
                Variants = DirectCast(info.GetValue("Variants", oldvariants.GetType()), Integer())
                Try
                    VariantEvent = DirectCast(info.GetValue("VariantEvent", oldvariants.GetType()), Integer())
                Catch
                    For A As Integer = 0 To 9
                        VariantEvent(A) = -1
                    Next
                End Try
            End Try
        Else
            GC.Collect()
            Application.DoEvents()

            HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")
            If HistoricalUnitCounter > -1 Then
                ReDim HistoricalUnitObj(HistoricalUnitCounter)
            Else
                ReDim HistoricalUnitObj(0)
            End If
            HistoricalUnitObj = DirectCast(info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType()), HistoricalUnitClass())

            HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")

            AreaCounter = info.GetInt32("AreaCounter")
            If AreaCounter > -1 Then
                ReDim AreaObj(AreaCounter)
            Else
                ReDim AreaObj(0)
            End If
            AreaIDCounter = info.GetInt32("AreaIDCounter")
            AreaObj = DirectCast(info.GetValue("AreaObj", AreaObj.GetType()), AreaClass())


            'Integer slots
            RegimeSlotShow2 = DirectCast(info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType()), Integer())
            'Integer slots
            RegimeSlotNato = DirectCast(info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType()), Integer())
            'Integer slots
            GameSlotNato = DirectCast(info.GetValue("GameSlotNato", GameSlotNato.GetType()), Integer())
            ' On the new path only the small graphics pair is optional. If either read fails, both
            ' are rebuilt with Slotcounter + 1 entries of -1, which discards a RegimeSlotSmallGfx
            ' that had already been read.
            Try
                'Integer slots
                RegimeSlotSmallGfx = DirectCast(info.GetValue("RegimeSlotSmallGfx", RegimeSlotSmallGfx.GetType()), Integer())
                'Integer slots
                GameSlotSmallGfx = DirectCast(info.GetValue("GameSlotSmallGfx", GameSlotSmallGfx.GetType()), Integer())
            Catch
                'Missing data, just add a new slot
                ReDim RegimeSlotSmallGfx(Slotcounter)
                ReDim GameSlotSmallGfx(Slotcounter)
                For A As Integer = 0 To Slotcounter
                    RegimeSlotSmallGfx(A) = -1
                    GameSlotSmallGfx(A) = -1
                Next
            End Try

            'Added this as a boolean
            GameSlotShow = DirectCast(info.GetValue("GameSlotShow", GameSlotShow.GetType()), [Boolean]())
            GameSlotShow2 = DirectCast(info.GetValue("GameSlotShow2", GameSlotShow2.GetType()), [Boolean]())


            'Added these as arrays - recently
            Variants = DirectCast(info.GetValue("Variants", Variants.GetType()), Integer())
            VariantEvent = DirectCast(info.GetValue("VariantEvent", VariantEvent.GetType()), Integer())
        End If

        EventCounter = info.GetInt32("EventCounter")
        If EventCounter > -1 Then
            ReDim EventObj(EventCounter)
        Else
            ReDim EventObj(0)
        End If
        EventObj = DirectCast(info.GetValue("EventObj", EventObj.GetType()), EventClass())

        ' EventPicName and eventPicLibId are filled from the file, while EventPicNr is only sized
        ' here, so every slot keeps the Integer default of 0 as far as this constructor goes.
        EventPicCounter = info.GetInt32("EventPicCounter")
        If EventPicCounter > -1 Then
            ReDim EventPicName(EventPicCounter)
            ReDim EventPicNr(EventPicCounter)
            ReDim eventPicLibId(EventPicCounter)
        Else
            ReDim EventPicName(0)
            ReDim EventPicNr(0)
            ReDim eventPicLibId(0)
        End If
        EventPicName = DirectCast(info.GetValue("EventPicName", EventPicName.GetType()), String())
        ' Saves without library IDs for event pictures get one new LibIdClass per picture slot,
        ' from 0 to EventPicCounter. With a counter of -1 the loop body never runs, and the single
        ' slot stays Nothing.
        Try
            eventPicLibId = DirectCast(info.GetValue("EventPicLibId", eventPicLibId.GetType()), LibIdClass())
        Catch ex As Exception
            If EventPicCounter > -1 Then
                ReDim eventPicLibId(EventPicCounter)

            Else
                ReDim eventPicLibId(0)

            End If
            For i As Integer = 0 To EventPicCounter
                eventPicLibId(i) = New LibIdClass
            Next i
        End Try


        ' The whole small-picture block is optional. If the counter or either array is missing,
        ' everything resets to an empty state with counter -1. As with event pictures, SmallPicNr
        ' is sized but not read.
        Try
            SmallPicCounter = info.GetInt32("SmallPicCounter")
            If SmallPicCounter > -1 Then
                ReDim SmallPicName(SmallPicCounter)
                ReDim SmallPicNr(SmallPicCounter)
                ReDim SmallLibId(SmallPicCounter)
            Else
                ReDim SmallPicName(0)
                ReDim SmallPicNr(0)
                ReDim SmallLibId(0)
            End If
            SmallPicName = DirectCast(info.GetValue("SmallPicName", SmallPicName.GetType()), String())
            SmallLibId = DirectCast(info.GetValue("SmallLibId", SmallLibId.GetType()), LibIdClass())
        Catch
            SmallPicCounter = -1
            ReDim SmallPicName(0)
            ReDim SmallPicNr(0)
            ReDim SmallLibId(0)
        End Try

        ' Reinforcement types are read as one group. A failure in any required part (counter, ID
        ' counter, names, library IDs or IDs) drops to the outer catch, which empties all four
        ' arrays and sets both counters to -1.
        Try
            ReinfCounter = info.GetInt32("ReinfCounter")
            reinfIdCounter = info.GetInt32("ReinfIdCounter")
            If ReinfCounter > -1 Then
                ReDim ReinfName(ReinfCounter)
                ReDim ReinfId(ReinfCounter)
                ReDim ReinfLibId(ReinfCounter)
                ReDim ReinfRatio(ReinfCounter)
            Else
                ReDim ReinfName(0)
                ReDim ReinfId(0)
                ReDim ReinfLibId(0)
                ReDim ReinfRatio(0)
            End If
            ReinfName = DirectCast(info.GetValue("ReinfName", ReinfName.GetType()), String())
            ReinfLibId = DirectCast(info.GetValue("ReinfLibId", ReinfLibId.GetType()), LibIdClass())
            ReinfId = DirectCast(info.GetValue("ReinfId", ReinfId.GetType()), Integer())
            ' A missing ratio array leaves the ReDim from above in place, sized by ReinfCounter,
            ' so the loop stays in bounds and every type gets ratio 1.
            Try
                ReinfRatio = DirectCast(info.GetValue("ReinfRatio", ReinfRatio.GetType()), Integer())
            Catch
                For A As Integer = 0 To ReinfCounter
                    ReinfRatio(A) = 1
                Next
            End Try
            ' If the saved ratio array is shorter than the names array, it is extended to
            ' ReinfCounter, keeping the saved ratios and leaving the new tail at 0. For example,
            ' names 0-4 with ratios 0-2 and ReinfCounter 4 end with ratios 0-4, where slots 3 and
            ' 4 hold 0.
            If ReinfRatio.GetUpperBound(0) < ReinfName.GetUpperBound(0) Then
                'Where does missing values come from? Temp fix !
                ReDim Preserve ReinfRatio(ReinfCounter)
            End If
        Catch
            ReinfCounter = -1
            reinfIdCounter = -1
            ReDim ReinfName(0)
            ReDim ReinfId(0)
            ReDim ReinfLibId(0)
            ReDim ReinfRatio(0)
        End Try

        ' Passwords, master file, victory points and winner are required entries. LastWinner is
        ' the only one in this group with a default, -1.
        LoadPass = info.GetString("LoadPass")
        EditPass = info.GetString("EditPass")
        MasterFile = info.GetString("MasterFile")
        VPWin = info.GetInt32("VPWin")
        Winner = info.GetInt32("Winner")
        Try
            LastWinner = info.GetInt32("LastWinner")
        Catch
            LastWinner = -1
        End Try

        RuleVar = DirectCast(info.GetValue("RuleVar", RuleVar.GetType()), Single())
        RuleGroup = DirectCast(info.GetValue("RuleGroup", RuleGroup.GetType()), Integer())

        ' SetDefaultRules(True) runs only after RuleVar and RuleGroup hold the saved values, so
        ' anything it writes is not overwritten by those reads. The version fixes further down
        ' then apply on top of its result.
        SetDefaultRules(True)

        PasswordsOn = info.GetBoolean("PasswordsOn")
        InTurn = info.GetBoolean("InTurn")
        AlternateRound = info.GetInt32("AlternateRound")
        Try
            AlternateRound2 = info.GetInt32("AlternateRound2")
        Catch
            AlternateRound2 = -1
        End Try
        StartData = info.GetDateTime("StartData")
        ResCostMod = info.GetSingle("ResCostMod")
        SupplyMultiplier = info.GetSingle("SupplyMultiplier")
        PPMultiplier = info.GetSingle("PPMultiplier")
        ASOn = info.GetBoolean("AsOn")
        RegimeSlotShow = DirectCast(info.GetValue("RegimeSlotShow", RegimeSlotShow.GetType()), [Boolean]())

        GC.Collect()
        Application.DoEvents()

        NoPlayChoice = info.GetBoolean("NoPlayChoice")
        NoAIAdvice = info.GetBoolean("NoAIAdvice")
        PBEM = info.GetBoolean("PBEM")
        ScreenShotOn = info.GetBoolean("ScreenShotOn")
        CreatedWithShrowd = info.GetBoolean("CreatedWithShrowd")
        ShrowdPeek = info.GetBoolean("ShrowdPeek")

        ''Libraryies
        If Version >= 405 Then
            ' Libraries exist only from version 405 on. Earlier saves, and any failure reading
            ' either block, leave that counter at -1 and a single empty slot. The two blocks fail
            ' independently of each other.
            Try
                LibraryCounter = info.GetInt32("LibraryCounter")
                If LibraryCounter > -1 Then
                    ReDim LibraryObj(LibraryCounter)
                Else
                    ReDim LibraryObj(0)
                End If
                LibraryObj = DirectCast(info.GetValue("LibraryObj", LibraryObj.GetType()), LibraryClass())
            Catch ex As Exception
                LibraryCounter = -1
                ReDim LibraryObj(0)
            End Try

            Try
                LibVarCounter = info.GetInt32("LibVarCounter")
                If LibVarCounter > -1 Then
                    ReDim LibVarObj(LibVarCounter)
                Else
                    ReDim LibVarObj(0)
                End If
                LibVarObj = DirectCast(info.GetValue("LibVarObj", LibVarObj.GetType()), LibVarClass())
            Catch ex As Exception
                LibVarCounter = -1
                ReDim LibVarObj(0)
            End Try
        Else
            LibraryCounter = -1
            ReDim LibraryObj(0)
            LibVarCounter = -1
            ReDim LibVarObj(0)
        End If

        'Increase events to 12
        If Variants.GetUpperBound(0) <= 9 Or Version < 170 Then 'Converstion of files saved with less than verion 1.70
            ' This resizes to twelve variant slots and marks the two new ones -1. The test is true
            ' for any array whose upper bound is 9 or less, or any file below version 170. In the
            ' second case, slots 10 and 11 are reset to -1 even when the file saved values there.
            ReDim Preserve Variants(11)
            ReDim Preserve VariantEvent(11)
            VariantEvent(10) = -1
            VariantEvent(11) = -1
            Variants(10) = -1
            Variants(11) = -1
        End If

        ' Older files get fixed values written into specific rule slots. Below 174, slots 820 and
        ' 822 become -1. Below 203, slots 857 and 858 copy slots 99 and 3 while they are still 0.
        ' These run after SetDefaultRules, so they override whatever it placed in those slots.
        If Version < 174 Then
            RuleVar(820) = -1
            RuleVar(822) = -1
        End If

        If Version < 203 Then
            If RuleVar(857) = 0 Then RuleVar(857) = RuleVar(99)
            If RuleVar(858) = 0 Then RuleVar(858) = RuleVar(3)
        End If

        ' The penalty and weather arrays are required and are cast through the field's existing
        ' array type, like the slot arrays above.
        MoveTypePenalty = DirectCast(info.GetValue("MoveTypePenalty", MoveTypePenalty.GetType()), Integer())
        UnitTypePenalty = DirectCast(info.GetValue("UnitTypePenalty", UnitTypePenalty.GetType()), Integer())


        WheaterColor = DirectCast(info.GetValue("WheaterColor", WheaterColor.GetType()), Integer())

        Designer = info.GetString("Designer")
        Designer2 = info.GetString("Designer2")
        MasterfileReadPeople = info.GetBoolean("MasterfileReadPeople")

        ' From here on, most settings are optional, each with its own default: an empty string for
        ' paths and names, -1 for most counters and IDs, and 0 or False for modes and flags.
        Try
            SystemGfx = info.GetString("SystemGfx")
        Catch
            SystemGfx = ""
        End Try
        Try
            ScenarioDir = info.GetString("ScenarioDir")
        Catch
            ScenarioDir = ""
        End Try
        Try
            SoundDir = info.GetString("SoundDir")
        Catch
            SoundDir = ""
        End Try

        Try
            UseAI = info.GetInt32("UseAI")
        Catch
            UseAI = 0
        End Try

        Try
            DontShowAIMove = info.GetBoolean("DontShowAIMove")
        Catch
            DontShowAIMove = False
        End Try

        ' SetEventNames rebuilds the check and command catalogue in code on every load, so the
        ' catalogue used afterwards does not depend on anything read from the file.
        SetEventNames()

        Try
            GameID = info.GetInt32("GameID")
        Catch
            GameID = -1
        End Try

        Try
            LoadGame = info.GetString("LoadGame")
        Catch
            LoadGame = ""
        End Try


        Try
            CampaignRoom = info.GetInt32("CampaignRoom")
        Catch
            CampaignRoom = -1
        End Try

        Try
            SFModelIDCounter = info.GetInt32("SFModelIDCounter")
        Catch
            SFModelIDCounter = -1
        End Try

        Try
            TurnString = info.GetString("TurnString")
        Catch
            TurnString = ""
        End Try

        Try
            Loadable = info.GetBoolean("Loadable")
        Catch
            Loadable = False
        End Try

        Try
            RuleSetName = info.GetString("RuleSetName")
        Catch
            RuleSetName = ""
        End Try

        Try
            DoAllied = info.GetBoolean("DoAllied")
        Catch
            DoAllied = False
        End Try

        ' Usage and name share one Try. If the name is missing, the flag is reset to False even
        ' when it was read successfully, and the overlay name falls back to the path shown.
        Try
            PermanentOverlayUse = info.GetBoolean("PermanentOverlayUse")
            PermanentOverlayName = info.GetString("PermanentOverlayName")
        Catch
            PermanentOverlayName = "systemgraphics/trans.bmp"
            PermanentOverlayUse = False
        End Try

        ' The three PBEM identity values are read together, and a failure on any of them resets
        ' all three.
        Try
            PbemGameID = info.GetInt32("PbemGameID")
            PbemPlayer1 = info.GetString("PbemPlayer1")
            PbemPlayer2 = info.GetString("PbemPlayer2")
        Catch
            PbemGameID = 0
            PbemPlayer1 = ""
            PbemPlayer2 = ""
        End Try
        Try
            PbemGameOver = info.GetInt32("PbemGameOver")
        Catch
            PbemGameOver = 0
        End Try
        Try
            PbemDrawGame = info.GetInt32("PbemDrawGame")
        Catch
            PbemDrawGame = 0
        End Try

        Try
            SimpleEditor = info.GetBoolean("SimpleEditor")
        Catch
            SimpleEditor = False
        End Try

        ' The four ID counters form one group that falls back to -1 together. LocIdCounter is read
        ' separately below, under the lower-case key locIdCounter.
        Try
            RegimeIdCounter = info.GetInt32("RegimeIdCounter")
            SFTypeIdCounter = info.GetInt32("SFTypeIdCounter")
            PeopleIdCounter = info.GetInt32("PeopleIdCounter")
            EventIdCounter = info.GetInt32("EventIdCounter")
        Catch
            RegimeIdCounter = -1
            SFTypeIdCounter = -1
            PeopleIdCounter = -1
            EventIdCounter = -1
        End Try

        Try
            LocIdCounter = info.GetInt32("locIdCounter")
        Catch
            LocIdCounter = -1
        End Try

        Try
            ExtraTabName = info.GetString("ExtraTabName")
            ExtraTabEvent = info.GetInt32("ExtraTabEvent")
        Catch
            ExtraTabEvent = -1
            ExtraTabName = ""
        End Try

        Try
            ExtraTabName2 = info.GetString("ExtraTabName2")
            ExtraTabEvent2 = info.GetInt32("ExtraTabEvent2")
            ExtraTabName3 = info.GetString("ExtraTabName3")
            ExtraTabEvent3 = info.GetInt32("ExtraTabEvent3")
        Catch
            ExtraTabEvent2 = -1
            ExtraTabName2 = ""
            ExtraTabEvent3 = -1
            ExtraTabName3 = ""
        End Try
        Try
            ExtraTabName4 = info.GetString("ExtraTabName4")
            ExtraTabEvent4 = info.GetInt32("ExtraTabEvent4")
        Catch
            ExtraTabEvent4 = -1
            ExtraTabName4 = ""
        End Try
        ' A save without map metadata gets the name and designer texts shown and map version 1.
        Try
            MapName = info.GetString("MapName")
            MapDesigner = info.GetString("MapDesigner")
            MapVersion = info.GetInt32("MapVersion")
        Catch
            MapName = "Unnamed"
            MapDesigner = "Unkown"
            MapVersion = 1
        End Try
        Try
            CombatLogId = info.GetInt32("CombatLogId")
        Catch
            CombatLogId = 0
        End Try

        Try
            scenarioVersion = info.GetString("scenarioVersion")
        Catch
            scenarioVersion = ""
        End Try

        Try
            scenarioVersionMaster = info.GetString("scenarioVersionMaster")
        Catch
            scenarioVersionMaster = ""
        End Try
        ' When the entry is missing, the existing transportMovementType array is zeroed from 0 to
        ' MoveGroup2, so it must already hold at least MoveGroup2 + 1 entries.
        Try
            transportMovementType = DirectCast(info.GetValue("transportMovementType", transportMovementType.GetType()), Integer())
        Catch
            For i2 As Integer = 0 To MoveGroup2
                transportMovementType(i2) = 0
            Next
        End Try
        Try
            specialSaveMode = info.GetInt32("specialSaveMode")
        Catch
            specialSaveMode = 0
        End Try

        'FIXES

        If RuleVar(316) = 0 Then
            ' Rule slots 316, 317 and 319 are raised from 0 to 1 on every load whatever the
            ' version, so a loaded game never keeps 0 in them.
            RuleVar(316) = 1
        End If

        If RuleVar(317) = 0 Then
            RuleVar(317) = 1
        End If

        If RuleVar(319) = 0 Then
            RuleVar(319) = 1
        End If

        ' When rule 344 is 1 and the editor's HideUnit is still 0, HideUnit becomes 2. This writes
        ' to TGame.EditObj, outside the object being built, and reads the rule through TGame.Data.
        If TGame.Data.RuleVar(344) = 1 And TGame.EditObj.HideUnit = 0 Then
            TGame.EditObj.HideUnit = 2
        End If

        'Clear junk
        For A As Integer = 440 To 500
            ' For rule slots 440 to 500, a value whose RuleString is empty is zeroed, so only
            ' slots that have a rule name keep a loaded value.
            If RuleString(A) = "" Then
                RuleVar(A) = 0
            End If
        Next

        ' Version is set to CONSTVERSION only after every version-dependent conversion above has
        ' run, so from here on the object reports the current format. TGame.Data.Version was set
        ' from the file earlier and is not touched here.
        Version = CONSTVERSION

    End Sub

End Class
