' Reads and writes the replay script's ini files through SettingsFile. saveBot copies the player's
' current car (model, enabled extras, colour indices) and ped (model, six component pairs) into
' BOT_ sections, then writes the PLAYBACK tuning values. loadAll pulls general, handling,
' playback, GUI, camera, per-bot and best-time settings into shared state held in InterCom,
' RRR_Common, RRRBot, GTAMenu and this module. Both open the file, call Load before any read or
' write, and Dispose it at the end. Only saveBot calls Save.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports GTA
Module INIFile

    ''' <summary>
    ''' loadAll ReDims these arrays without Preserve to exactly the number of names in the
    ''' BEST_TIMES section, so their loaded length is that count, not 51.
    ''' </summary>
    Public BEST_TIMES(50) As Integer
    ''' <summary>
    ''' Holds the key names of the BEST_TIMES section, parallel by index to BEST_TIMES.
    ''' </summary>
    Public BEST_DRIVERS(50) As String
    Public BEST_CARS(50) As String
    ''' <summary>
    ''' One Vector4 per bot slot, built from the four comma-separated colour indices of
    ''' AI_CAR_COLORS. The Collection indexer only replaces items, so an entry must exist for every
    ''' slot up to MAX_DRIVERS before loadAll runs.
    ''' </summary>
    Public BOT_CAR_COLORS As New Collection(Of Vector4)
    ''' <summary>
    ''' Raw AI_PED_COMPONENTS string per slot, stored unparsed. Like BOT_CAR_COLORS, it needs an
    ''' existing entry per slot.
    ''' </summary>
    Public BOT_PED_COMPONENTS As New Collection(Of String)
    Public BOT_PED_TEXTURES As New Collection(Of Integer)
    ''' <summary>
    ''' Speed factor per slot, stored as the ini percentage divided by 100.
    ''' </summary>
    Public BOT_MULTIPLIERS As New Collection(Of Single)
    ''' <summary>
    ''' Replaced by MENU_OPEN from the COMMANDS section when loadAll finds it.
    ''' </summary>
    Public KEY_MENU_OPEN As Keys = Keys.F1



    ''' <summary>
    ''' filename is a bare name under scripts\mbreplay with ".ini" appended. With OnlyTimes True,
    ''' the car and ped capture is skipped and only the PLAYBACK values are written.
    ''' </summary>
    Public Sub saveBot(ByVal filename As String, Optional OnlyTimes As Boolean = False)
        Dim carColors As String
        Dim carComponents As String
        Dim playerPed As Ped
        Dim pedComponents As String

        Dim settings As SettingsFile = Nothing


        ' A new file starts as a copy of template.ini, so keys that this method does not write
        ' keep the template's values.
        If Not File.Exists(GTA.Game.InstallFolder & "\scripts\mbreplay\" & filename & ".ini") Then
            If (File.Exists(GTA.Game.InstallFolder & "\scripts\mbreplay\template.ini")) Then
                File.Copy(GTA.Game.InstallFolder & "\scripts\mbreplay\template.ini", GTA.Game.InstallFolder & "\scripts\mbreplay\" & filename & ".ini")
                GTA.Game.Console.Print("Creating new config...")
            End If
        End If

        settings = SettingsFile.Open(GTA.Game.InstallFolder & "\scripts\mbreplay\" & filename & ".ini")

        GTA.Game.Console.Print("saving: \scripts\mbreplay\" & filename & ".ini")
        ' Load must come before SetValue so that existing keys are kept and only the ones written
        ' below change.
        settings.Load()

        GTA.Game.Console.Print(GTA.Game.LocalPlayer.Character.Skin.Model.Hash)
        Dim COMPONENT_COUNTER As Integer = 0
        If OnlyTimes = True Then GoTo SKIP_CAR_SAVE
        ' Car and ped data are both captured only inside this branch. A player on foot therefore
        ' leaves every BOT_ section unchanged.
        If GTA.Game.LocalPlayer.Character.isSittingInVehicle Then
            Dim car As Vehicle

            car = GTA.Game.LocalPlayer.Character.CurrentVehicle
            'save Car Components

            carComponents = ""
            ' Builds a comma list of the IDs of enabled extras among slots 1 to 9. The separator
            ' is added only once the list is non-empty, so extras 2 and 5 enabled give "2,5" with
            ' no leading comma.
            For COMPONENT_COUNTER = 1 To 9
                If Not car.Extras(COMPONENT_COUNTER) Is Nothing Then
                    Dim separator As String = ""
                    If (carComponents <> "") Then separator = ","
                    If car.Extras(COMPONENT_COUNTER).Enabled Then
                        carComponents &= separator & CStr(car.Extras(COMPONENT_COUNTER).ID)
                    End If
                End If
            Next
            ' Every slot from 0 to MAX_DRIVERS inclusive gets the same car model name and extras
            ' list. Colours, ped components and ped model below go to BOT_0 only.
            For COMPONENT_COUNTER = 0 To InterCom.MAX_DRIVERS
                settings.SetValue("BOT_" & COMPONENT_COUNTER, "AI_CAR_MODELS", CHandlingData.getVehicleName(GTA.Game.LocalPlayer.Character.CurrentVehicle))
                settings.SetValue("BOT_" & COMPONENT_COUNTER, "AI_CAR_COMPONENTS", carComponents)
            Next

            ' Palette indices in the order main, feature 1, feature 2, specular, for example
            ' "0,12,12,0". loadAll accepts this only when it splits into exactly four parts.
            carColors = ""
            carColors &= car.Color.Index & ","
            carColors &= car.FeatureColor1.Index & ","
            carColors &= car.FeatureColor2.Index & ","
            carColors &= car.SpecularColor.Index
            settings.SetValue("BOT_0", "AI_CAR_COLORS", carColors)
            car = Nothing

            ' Writes model index then texture index for Head, UpperBody, LowerBody, Feet, Hair and
            ' Suse, each followed by a comma. The result is twelve numbers with a trailing comma.
            pedComponents = ""
            playerPed = GTA.Game.LocalPlayer.Character
            With playerPed
                pedComponents &= .Skin.Component(PedComponent.Head).ModelIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Head).TextureIndex & ","
                pedComponents &= .Skin.Component(PedComponent.UpperBody).ModelIndex & ","
                pedComponents &= .Skin.Component(PedComponent.UpperBody).TextureIndex & ","
                pedComponents &= .Skin.Component(PedComponent.LowerBody).ModelIndex & ","
                pedComponents &= .Skin.Component(PedComponent.LowerBody).TextureIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Feet).ModelIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Feet).TextureIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Hair).ModelIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Hair).TextureIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Suse).ModelIndex & ","
                pedComponents &= .Skin.Component(PedComponent.Suse).TextureIndex & ","
            End With

            settings.SetValue("BOT_0", "AI_PED_COMPONENTS", pedComponents)
            ' A player using the generic "PLAYER" model is saved under a named model for the
            ' current episode. Any other model is saved as its numeric hash, which loadAll tells
            ' apart with IsNumeric. No model is written for any other episode value.
            If GTA.Game.CurrentEpisode = GameEpisode.GTAIV Then
                If playerPed.Model.Hash = GTA.Game.GenerateHash("PLAYER") Then
                    settings.SetValue("BOT_0", "AI_PED_MODELS", "IG_NIKO")
                Else
                    settings.SetValue("BOT_0", "AI_PED_MODELS", GTA.Game.LocalPlayer.Character.Model.Hash)
                End If
            ElseIf GTA.Game.CurrentEpisode = GameEpisode.TBOGT Then
                If playerPed.Model.Hash = GTA.Game.GenerateHash("PLAYER") Then
                    settings.SetValue("BOT_0", "AI_PED_MODELS", "IG_LUIS")
                Else
                    settings.SetValue("BOT_0", "AI_PED_MODELS", GTA.Game.LocalPlayer.Character.Model.Hash)
                End If
            ElseIf GTA.Game.CurrentEpisode = GameEpisode.TLAD Then
                If playerPed.Model.Hash = GTA.Game.GenerateHash("PLAYER") Then
                    settings.SetValue("BOT_0", "AI_PED_MODELS", "IG_JOHNNY")
                Else
                    settings.SetValue("BOT_0", "AI_PED_MODELS", GTA.Game.LocalPlayer.Character.Model.Hash)
                End If
            End If

        End If
' Reached either by the OnlyTimes jump or after the vehicle branch, so the PLAYBACK values below
' are written on every call.
SKIP_CAR_SAVE:
        settings.SetValue("AI_SPEED_FIX", "PLAYBACK", InterCom.RRR_SPEED_FIX)
        settings.SetValue("AI_BREAK_FIX", "PLAYBACK", InterCom.RRR_BREAK_FIX)


        settings.SetValue("AI_SPEED_FIX_CURVE", "PLAYBACK", RRR_Common.SPEED_FIX_45_DEGREE_CURVE)

        settings.SetValue("AI_SPEED_FIX_CURVE_AHEAD", "PLAYBACK", RRR_Common.SPEED_FIX_45_DEGREE_CURVE_AHEAD)

        settings.SetValue("AI_SPEED_FIX_FRICTION", "PLAYBACK", RRR_Common.SPEED_FIX_ANY_HIGH_FRICTION)

        settings.SetValue("AI_SPEED_FIX_HIGH", "PLAYBACK", RRR_Common.SPEED_FIX_ANYTHING_HAPPENS_ABOVE_SPEED)
        settings.SetValue("AI_SPEED_FIX_LOW", "PLAYBACK", RRR_Common.SPEED_FIX_ANYTHING_HAPPENS_BELOW_SPEED)
        settings.SetValue("AI_SPEED_FIX_CURVE_AHEAD", "PLAYBACK", RRR_Common.SPEED_FIX_45_DEGREE_CURVE_AHEAD)
        settings.SetValue("AI_DISABLE_HIT_CHECK", "PLAYBACK", RRR_Common.AI_DISABLE_HIT_CHECK)
        ' Written as an integer. loadAll reads it back as a float and converts it with CInt.
        settings.SetValue("AI_TICK_INTERVAL", "PLAYBACK", RRR_Common.tickCount)
        ' Save must precede Dispose, or the values set above are not written to disk.
        settings.Save()
        settings.Dispose()
    End Sub


    ''' <summary>
    ''' Without a comma, the text is taken as a colour name. With commas, exactly four integers are
    ''' read as alpha, red, green, blue, so "255,255,0,0" is opaque red. Any other part count
    ''' returns White. Integer.Parse throws on non-numeric parts, and FromArgb throws on values
    ''' outside 0 to 255.
    ''' </summary>
    Public Function parseColor(ByVal e As String) As System.Drawing.Color
        If Not (e.Contains(",")) Then
            Return System.Drawing.Color.FromName(e)
        End If
        Dim arr() As String = e.Split(New Char() {","c})
        If arr.Length = 4 Then
            Return System.Drawing.Color.FromArgb(Integer.Parse(arr(0)), Integer.Parse(arr(1)), Integer.Parse(arr(2)), Integer.Parse(arr(3)))
        End If
        Return System.Drawing.Color.White
    End Function

    ''' <summary>
    ''' slot picks the NEW_RRR_LIST entry that receives car models and components. Other per-bot
    ''' data goes into shared module and RRR_Common collections, so each call overwrites them
    ''' whatever the slot.
    ''' </summary>
    Public Sub loadAll(ByVal filename As String, ByVal slot As Integer)

        Dim settings As SettingsFile = Nothing

        RRR_FileData.reloadDisclaimer("r3play_readme.txt")

        ' Falls back to scripts\mbreplay.ini when the named file is missing.
        If File.Exists(GTA.Game.InstallFolder & "\scripts\mbreplay\" & filename & ".ini") Then
            settings = SettingsFile.Open(GTA.Game.InstallFolder & "\scripts\mbreplay\" & filename & ".ini")
            GTA.Game.Console.Print("loading: \scripts\mbreplay\" & filename & ".ini")
        Else
            settings = SettingsFile.Open(GTA.Game.InstallFolder & "\scripts\mbreplay.ini")
            GTA.Game.Console.Print("loading default ini")
        End If
        settings.Load()

        ' Most reads pass the current value as the default, so a missing key leaves it unchanged.
        ' Only BOTS(0) receives these general and handling values.
        InterCom.BOTS(0).PATH_DIR = settings.GetValueString("DIR_PATH", "GENERAL", InterCom.BOTS(0).PATH_DIR)
        InterCom.BOTS(0).REC_DENSITY = settings.GetValueFloat("REC_DENSITY", "GENERAL", InterCom.BOTS(0).REC_DENSITY)
        InterCom.BOTS(0).PRECISION_HEADING = settings.GetValueFloat("PRECISION", "HANDLING", InterCom.BOTS(0).PRECISION_HEADING)
        InterCom.BOTS(0).STEER_DISTANCE = settings.GetValueFloat("STEER_DISTANCE", "HANDLING", InterCom.BOTS(0).STEER_DISTANCE)
        InterCom.BOTS(0).FRICTION_FRONT_FIX = settings.GetValueFloat("FRICTION_FRONT_FIX", "HANDLING", InterCom.BOTS(0).FRICTION_FRONT_FIX)
        InterCom.BOTS(0).FRICTION_REAR_FIX = settings.GetValueFloat("FRICTION_REAR_FIX", "HANDLING", InterCom.BOTS(0).FRICTION_REAR_FIX)
        ' Unlike its neighbours, a missing key resets this to 0 instead of keeping the current
        ' offset.
        InterCom.BOTS(0).LAP_START_OFFSET = settings.GetValueInteger("LAP_START_OFFSET", "PLAYBACK", 0)
        InterCom.BOTS(0).DRAW_TRACK = settings.GetValueBool("DRAW_TRACK", "GENERAL", InterCom.BOTS(0).DRAW_TRACK)

        ' Must be read before the per-bot loops below, which run from 0 to MAX_DRIVERS inclusive.
        ' Every per-bot list needs MAX_DRIVERS + 1 entries, so shorter ones are filled again.
        InterCom.MAX_DRIVERS = settings.GetValueInteger("MAX_DRIVERS", "GENERAL", InterCom.MAX_DRIVERS)
        ' Count <= MAX_DRIVERS means fewer than MAX_DRIVERS + 1 entries. With MAX_DRIVERS 7, eight
        ' names are needed, so a list of seven triggers a refill.
        If RRR_Common.BOT_NAMES.Count <= InterCom.MAX_DRIVERS Then RRR_FileData.loadDriverSlots()
        For Each rrr As RRRBot.ExtendedRRR In RRRBot.NEW_RRR_LIST
            If rrr.AI_CAR_MODELS.Count <= InterCom.MAX_DRIVERS Then rrr.loadDriverSlots()
        Next

        InterCom.RRR_BREAK_FIX = settings.GetValueFloat("AI_BREAK_FIX", "PLAYBACK", InterCom.RRR_BREAK_FIX)
        InterCom.RRR_SPEED_FIX = settings.GetValueFloat("AI_SPEED_FIX", "PLAYBACK", InterCom.RRR_SPEED_FIX)
        RRR_Common.HIDE_GAME_HUD = settings.GetValueBool("HIDE_GAME_HUD", "GENERAL", RRR_Common.HIDE_GAME_HUD)
        RRR_Common.SPEED_FIX_ANYTHING_HAPPENS_BELOW_SPEED = settings.GetValueFloat("AI_SPEED_FIX_LOW", "PLAYBACK", RRR_Common.SPEED_FIX_ANYTHING_HAPPENS_BELOW_SPEED)
        RRR_Common.SPEED_FIX_ANYTHING_HAPPENS_ABOVE_SPEED = settings.GetValueFloat("AI_SPEED_FIX_HIGH", "PLAYBACK", RRR_Common.SPEED_FIX_ANYTHING_HAPPENS_ABOVE_SPEED)
        RRR_Common.SPEED_FIX_45_DEGREE_CURVE = settings.GetValueFloat("AI_SPEED_FIX_CURVE", "PLAYBACK", RRR_Common.SPEED_FIX_45_DEGREE_CURVE)
        RRR_Common.SPEED_FIX_ANY_HIGH_FRICTION = settings.GetValueFloat("AI_SPEED_FIX_FRICTION", "PLAYBACK", RRR_Common.SPEED_FIX_ANY_HIGH_FRICTION)
        RRR_Common.DANGEROUS_CURVE_ANGLE = settings.GetValueFloat("AI_DANGEROUS_CURVE", "PLAYBACK", RRR_Common.DANGEROUS_CURVE_ANGLE)
        RRR_Common.DANGEROUS_CURVE_LOOKUP_DST = settings.GetValueInteger("AI_DANGEROUS_CURVE_PRECISION", "PLAYBACK", RRR_Common.DANGEROUS_CURVE_LOOKUP_DST)
        ' The current value passes through CInt before serving as the integer default.
        RRR_Common.SPEED_FIX_POSSIBLE_CRASH = settings.GetValueInteger("AI_SPEED_FIX_POSSIBLE_CRASH", "PLAYBACK", CInt(RRR_Common.SPEED_FIX_POSSIBLE_CRASH))
        RRR_Common.SPEED_FIX_45_DEGREE_CURVE_AHEAD = settings.GetValueFloat("AI_SPEED_FIX_CURVE_AHEAD", "PLAYBACK", RRR_Common.SPEED_FIX_45_DEGREE_CURVE_AHEAD)
        RRR_Common.DISPLAY_GUI = settings.GetValueBool("DISPLAY_GUI", "GENERAL", RRR_Common.DISPLAY_GUI)

        ' A missing key resets this to the fixed "IVMB Replay" rather than keeping the current
        ' name.
        RRR_Common.SCRIPT_NAME = settings.GetValueString("REC_NAME", "GENERAL", "IVMB Replay")
        RRR_Common.AI_DISABLE_HIT_CHECK = settings.GetValueBool("AI_DISABLE_HIT_CHECK", "PLAYBACK", RRR_Common.AI_DISABLE_HIT_CHECK)

        RRR_Common.AI_DISABLE_DANGEROUS_CURVES = settings.GetValueBool("AI_DISABLE_DANGEROUS_CURVES", "PLAYBACK", RRR_Common.AI_DISABLE_DANGEROUS_CURVES)
        RRRBot.CELL_SIZEX = settings.GetValueFloat("CELL_SIZE_X", "START_POSITIONS", RRRBot.CELL_SIZEX)
        RRRBot.CELL_SIZEY = settings.GetValueFloat("CELL_SIZE_Y", "START_POSITIONS", RRRBot.CELL_SIZEY)

        RRR_Common.SHOW_AI_NAMES = settings.GetValueBool("SHOW_AI_NAMES", "PLAYBACK", RRR_Common.SHOW_AI_NAMES)
        RRR_Common.SHOW_BLIPS = settings.GetValueBool("SHOW_BLIPS", "PLAYBACK", RRR_Common.SHOW_BLIPS)

        RRR_Common.HINT_SOUND = settings.GetValueString("HINT_SOUND", "GENERAL", "KNIFE_SWIPE")
        RRR_Common.HINT_DELAY = settings.GetValueInteger("HINT_DELAY", "GENERAL", RRR_Common.HINT_DELAY)
        RRR_Common.DISPLAY_HINTS = settings.GetValueBool("DISPLAY_HINTS", "GENERAL", RRR_Common.DISPLAY_HINTS)

        RRR_Common.MENU_SOUND = settings.GetValueString("MENU_SOUND", "GENERAL", RRR_Common.MENU_SOUND)
        KEY_MENU_OPEN = settings.GetValueKey("MENU_OPEN", "COMMANDS", KEY_MENU_OPEN)
        Dim checkString As String
        GTAMenu.MENU_RECT = settings.GetValueBool("MENU_BACKGROUND_ON", "GUI", GTAMenu.MENU_RECT)
        RRR_FileData.pPosStyle = settings.GetValueInteger("TYPE", "START_POSITIONS", RRR_FileData.pPosStyle)
        ' Each GUI colour is replaced only when its key exists and is non-empty. Otherwise the
        ' current GTAMenu colour stays.
        checkString = settings.GetValueString("TEXT_COLOR", "GUI", "")
        If (checkString <> "") Then GTAMenu.TEXT_COLOR_DAY = parseColor(checkString)
        checkString = settings.GetValueString("SEL_RECT_COLOR", "GUI", "")
        If (checkString <> "") Then GTAMenu.SEL_RECT_COLOR = parseColor(checkString)
        checkString = settings.GetValueString("RECT_COLOR", "GUI", "")
        If (checkString <> "") Then GTAMenu.RECT_COLOR = parseColor(checkString)
        checkString = settings.GetValueString("SEL_TEXT_COLOR", "GUI", "")
        If (checkString <> "") Then GTAMenu.SEL_TEXT_COLOR = parseColor(checkString)


        ' CInt rounds to nearest with halves to even, so 100.6 gives 101 and 100.5 gives 100. A
        ' missing key yields 100 regardless of the current value.
        RRR_Common.tickCount = CInt(settings.GetValueFloat("AI_TICK_INTERVAL", "PLAYBACK", 100))


        ' A missing key resets this to "PLAYER".
        Common.DEFAULT_MODEL = settings.GetValueString("DEFAULT_MODEL", "GENERAL", "PLAYER")

        Dim COMPONENT_COUNTER As Integer = 0
        ' A slot with no AI_NAMES key gets an empty name, overwriting any previous one.
        For COMPONENT_COUNTER = 0 To InterCom.MAX_DRIVERS
            RRR_Common.BOT_NAMES(COMPONENT_COUNTER) = settings.GetValueString("BOT_" & COMPONENT_COUNTER, "AI_NAMES", "")
        Next

        Dim CarModelString As String
        Dim carColors As String
        Dim botPedModel As Model
        Dim botCarModel As Model
        Dim outSplitArray() As String
        Dim pedModel As String
        Dim slotCounter As Integer
        For slotCounter = 0 To InterCom.MAX_DRIVERS
            pedModel = settings.GetValueString("BOT_" & CStr(slotCounter), "AI_PED_MODELS", "")
            ' A numeric string such as a saved hash builds the model from that hash. Anything
            ' else, such as "IG_NIKO", builds it by name.
            If IsNumeric(pedModel) Then
                botPedModel = New Model(Integer.Parse(pedModel))
            Else
                botPedModel = New Model(pedModel)
            End If
            CarModelString = settings.GetValueString("BOT_" & CStr(slotCounter), "AI_CAR_MODELS", "")
            If IsNumeric(CarModelString) Then
                botCarModel = New Model(Integer.Parse(CarModelString))
            Else
                botCarModel = New Model(CarModelString)
            End If
            GTA.Game.Console.Print("444")
            GTA.Game.Console.Print(RRRBot.NEW_RRR_LIST.Count)
            ' Or evaluates both checks. A car model that is invalid or not a vehicle is stored as
            ' 0 for that slot.
            If Not botCarModel.IsValid Or Not botCarModel.IsVehicle Then
                RRRBot.NEW_RRR_LIST(slot).AI_CAR_MODELS(slotCounter) = 0
            Else
                RRRBot.NEW_RRR_LIST(slot).AI_CAR_MODELS(slotCounter) = botCarModel.Hash
            End If

            ' A ped model that is invalid or not a ped falls back to the hash of
            ' "M_Y_MULTIPLAYER".
            If Not botPedModel.IsValid Or Not botPedModel.IsPed Then
                RRR_Common.BOT_MODELS(slotCounter) = GTA.Game.GenerateHash("M_Y_MULTIPLAYER")
            Else
                RRR_Common.BOT_MODELS(slotCounter) = botPedModel.Hash
            End If

            ' When the string does not split into exactly four parts, the slot keeps its previous
            ' colour vector.
            carColors = settings.GetValueString("BOT_" & CStr(slotCounter), "AI_CAR_COLORS", "0,0,0,0")
            outSplitArray = carColors.Split(New Char() {","c})
            If outSplitArray.Length = 4 Then
                BOT_CAR_COLORS(slotCounter) = New Vector4(CSng(outSplitArray(0)), CSng(outSplitArray(1)), CSng(outSplitArray(2)), CSng(outSplitArray(3)))
            End If
            ' Components are stored on the list entry chosen by slot. The ped components and
            ' multipliers below are stored in module-level collections.
            RRRBot.NEW_RRR_LIST(slot).BOT_CAR_COMPONENTS(slotCounter) = settings.GetValueString("BOT_" & CStr(slotCounter), "AI_CAR_COMPONENTS", "")
            BOT_PED_COMPONENTS(slotCounter) = settings.GetValueString("BOT_" & CStr(slotCounter), "AI_PED_COMPONENTS", "")
            ' The ini gives the multiplier in percent; it is kept as a factor, so 100 is 1.0.
            BOT_MULTIPLIERS(slotCounter) = settings.GetValueFloat("BOT_" & CStr(slotCounter), "AI_MULTIPLIERS", 100) / 100
        Next

        Dim camOffset As Vector3
        Dim camPos As Vector3
        Dim camIndex As Integer
        Dim emptyVector As Vector3 = Nothing
        ' Reads camera indices 0 to 10. A zero vector serves as the "absent" marker, so a key that
        ' is explicitly all zeros cannot overwrite the current value. CAM_OFFSET_ keys fill
        ' CAM_OFFSETS_2 and CAM_POS_ keys fill CAM_OFFSETS.
        For camIndex = 0 To 10
            camOffset = settings.GetValueVector3("CAM_OFFSET_" & CStr(camIndex), "CAMERA", emptyVector)
            If (Not camOffset = emptyVector) Then RRR_Common.CAM_OFFSETS_2(camIndex) = camOffset
            camPos = settings.GetValueVector3("CAM_POS_" & CStr(camIndex), "CAMERA", emptyVector)
            If (Not camPos = emptyVector) Then RRR_Common.CAM_OFFSETS(camIndex) = camPos
        Next

        Dim c As Integer
        ' c is the number of key names in BEST_TIMES. With c = 0, the ReDim to -1 leaves both
        ' arrays empty.
        c = settings.GetValueNames("BEST_TIMES").Length
        ReDim BEST_DRIVERS(c - 1)
        ReDim BEST_TIMES(c - 1)
        ReDim BEST_DRIVERS(c - 1)
        Dim BEST_COUNTER As Integer = 0
        For Each s As String In settings.GetValueNames("BEST_TIMES")
            ' Empty names are skipped without advancing the counter, so later entries shift down
            ' and trailing slots keep 0 or Nothing.
            If Not s = "" Then
                ' Stops the loop once the counter reaches either array's length, instead of
                ' indexing past the end.
                If BEST_TIMES.Length <= BEST_COUNTER Or BEST_DRIVERS.Length <= BEST_COUNTER Then
                    GTA.Game.Console.Print("Error loading best itmes. array error")
                    Exit For
                End If
                ' The key name itself is the driver, and its value is the time. 100000 is the
                ' default when the value is absent.
                BEST_TIMES(BEST_COUNTER) = settings.GetValueInteger(s, "BEST_TIMES", "100000")
                BEST_DRIVERS(BEST_COUNTER) = s
                BEST_COUNTER += 1
            End If
        Next
        GTA.Game.Console.Print("Loaded " & c & " high scores..." & BEST_DRIVERS.Length)

        ' Disposed without Save, so loading never changes the file.
        settings.Dispose()
    End Sub


End Module
