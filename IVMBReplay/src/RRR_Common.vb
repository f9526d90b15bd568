' Holds the program's shared state in one module: option flags, tuning speeds and angles, strings,
' camera and drawing values, and many Collection(Of T) lists that other modules read and change
' directly. addCamOffsets is the only shown writer, and it appends to CAM_OFFSETS. initCommands
' returns at once when InterCom.BOTS is empty, and otherwise also ends without changing anything.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports XDMessaging

''' <summary>
''' Because this is a Module, every Public member is shared and can be reached unqualified from
''' other files, as RRR_Skip does with SHOULD_SKIP. There is one copy of each value for the whole
''' program.
''' </summary>
Module RRR_Common


    ''' <summary>
    ''' Only RRR_SLOT has a default (1, the first slot): flags start False, numbers at 0, and
    ''' strings and objects other than the collections as Nothing until assigned.
    ''' </summary>
    Public IS_GAME_HACKED_CAM As Boolean
    Public CURRENT_BOT As Integer ' Current bot for bot thoughts!
    Public ENABLE_COLLISION As Boolean
    Public RACE_TYPE As RRRBot.replayRaceType
    ''' <summary>
    ''' Each collection is created empty here. Collection(Of T) indexes from 0 and keeps
    ''' duplicates.
    ''' </summary>
    Public RRR_DANGEROUS_CURVES As New Collections.ObjectModel.Collection(Of Vector3)
    Public RRR_ULTRA_DANGEROUS_CURVES As New Collections.ObjectModel.Collection(Of Vector3)
    Public LAP_START_TIME As New Collections.ObjectModel.Collection(Of Single)
    Public LAP_START_STATE As New Collections.ObjectModel.Collection(Of RRRBot.START_STATE)
    Public CAM_OFFSETS As New Collections.ObjectModel.Collection(Of Vector3)
    Public CAM_OFFSETS_2 As New Collections.ObjectModel.Collection(Of Vector3)
    ''' <summary>
    ''' Vector3 is a structure, so before assignment this holds the zero vector rather than Nothing.
    ''' </summary>
    Public FIRST_POLE_POSITION As Vector3
    Public FIRST_POLE_HEADING As Single
    Public BOT_RRR_ID As New Collections.ObjectModel.Collection(Of Integer)
    ''' <summary>
    ''' Unlike the collections around it, this is declared without New, so it stays Nothing until
    ''' assigned. Calling Add, Item or Count before then raises NullReferenceException.
    ''' </summary>
    Public LOADED_REC As Collections.ObjectModel.Collection(Of Integer) ' ID of recording.
    Public BOT_NAMES As New Collections.ObjectModel.Collection(Of String)
    Public BOT_MODELS As New Collections.ObjectModel.Collection(Of Integer)
    Public BOT_STATE As New Collections.ObjectModel.Collection(Of Single)
    Public BOT_TIMER As New Collections.ObjectModel.Collection(Of Integer)
    Public BOT_CURRENT_PT As New Collections.ObjectModel.Collection(Of Single)
    Public BOT_SHOULD_RLD As New Collections.ObjectModel.Collection(Of Boolean)
    Public SHOULD_SKIP As New Collections.ObjectModel.Collection(Of Boolean)
    Public BOT_MAX_SPEED As New Collections.ObjectModel.Collection(Of Single)
    Public CAM_PATH_POSITIONS As New Collections.ObjectModel.Collection(Of Integer)
    Public SCORE_LIST As New Collections.ObjectModel.Collection(Of Integer)
    Public BOT_CHECKPOINT_PT As New Collections.ObjectModel.Collection(Of Integer)
    Public BOT_CURRENT_DNGR_ZONE As New Collections.ObjectModel.Collection(Of Integer)
    Public BOT_CURRENT_THOUGHTS As New Collections.ObjectModel.Collection(Of RRRBot.BotMind)
    Public SHOW_BLIPS As Boolean
    Public HINT_SOUND As String
    Public HINT_DELAY As Integer
    Public DISPLAY_HINTS As Boolean
    Public MENU_SOUND As String
    Public lastTick As Integer
    Public tickCount As Integer
    Public cPos As Vector3
    Public CHECKPOINT_PT As Vector3
    Public RRR_SLOT As Integer = 1
    Public reloadCount As Integer
    Public reloadList As New Collections.ObjectModel.Collection(Of Integer)
    Public SKIP_ID As Integer
    Public WATCH_COLLISION As Boolean
    Public ADVANCED_AI As Boolean
    Public SHOW_BOT_THOUGHTS As Boolean
    Public HIDE_GAME_HUD As Boolean
    Public XY_DRAWING As GTA.Vector2
    Public XY_SHOULD_DRAW As Boolean
    Public XY_DRAWN_STRING As String
    Public SHOW_AI_NAMES As Boolean
    Public SPEED_FIX_45_DEGREE_CURVE As Single
    Public SPEED_FIX_ANYTHING_HAPPENS_ABOVE_SPEED As Single
    Public SPEED_FIX_ANYTHING_HAPPENS_BELOW_SPEED As Single
    Public SPEED_FIX_POSSIBLE_CRASH As Single
    Public SPEED_FIX_ANY_HIGH_FRICTION As Single
    Public SPEED_FIX_45_DEGREE_CURVE_AHEAD As Single
    Public DISPLAY_GUI As Boolean
    Public SCRIPT_NAME As String
    Public AI_DISABLE_HIT_CHECK As Boolean
    Public AI_DISABLE_DANGEROUS_CURVES As Boolean
    Public PLAYERS_POS As Integer
    Public PATH_FILE As New Collections.ObjectModel.Collection(Of String)
    Public TEST_ITEM As Integer
    Public DANGEROUS_CURVE_ANGLE As Single
    Public DANGEROUS_CURVE_LOOKUP_DST As Integer
    Public FILE_EDITED_NAME As String
    Public FILE_EDITING_ON As Boolean
    Public loadedRecAddresses As New Collections.ObjectModel.Collection(Of Integer)
    Public DELAYED_RELEASE_RRR As Boolean
    Public IS_POINTED As Boolean
    Public WEB_CAM As Camera


    ''' <summary>
    ''' Appends at the end, so each offset's index equals how many offsets were added before it: the
    ''' third call stores at index 2. CAM_OFFSETS_2 is left untouched.
    ''' </summary>
    Sub addCamOffsets(ByVal off As Vector3)
        CAM_OFFSETS.Add(off)
    End Sub


    Sub initCommands()

        ' Reading Count needs InterCom.BOTS to be assigned. With no bots the sub leaves early, and
        ' with any bots it reaches End Sub anyway, so neither path changes state.
        If (InterCom.BOTS.Count = 0) Then Exit Sub
    End Sub


    ''' <summary>
    ''' Like LOADED_REC, ARROWS has no New, so it is Nothing until assigned, and ARROW is also
    ''' Nothing until set.
    ''' </summary>
    Public ARROWS As Collections.ObjectModel.Collection(Of GTA.Object)
    Public ARROW As GTA.Object

End Module
