Imports System.IO
Imports System.Runtime.Versioning
Imports System.Xml
Imports System.Xml.Serialization
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Knx.Bus.Common
Imports Knx.Falcon
Imports Knx.Falcon.Sdk
Imports Newtonsoft.Json

Partial Module branelorKNX

    ''' <summary>
    ''' Create or update Devices
    ''' </summary>
    Friend Sub SetupHSDevice(ByVal deviceRef As Integer, ByVal ActionPairs As List(Of KNXGroupAddresPair), ByVal bControl As Boolean, Optional ByVal iHS3Upgrade As Integer = 0)
        ' Built once per call and written only after the loop, so nothing inside the loop reads or
        ' changes it. If any pair throws partway through the list, this call never writes the
        ' DeviceType property.
        Dim hsTI As New TypeInfo
        ' This flag stays True only until the first pass clears the feature. It is switched off on
        ' that pass whatever the first pair holds, even a pair with an empty GroupAddress. So for
        ' a non-empty list the clearing and the Poll setup happen once per call.
        Dim bSetupInterface As Boolean = True

        ' There is one slot per pair, indexed by i. A pair with no group address leaves its slot
        ' Nothing, and Join turns that into an empty entry. Count 0 gives an empty array; a
        ' Nothing list fails here.
        Dim DeviceSubType(ActionPairs.Count - 1)

        ' This stays at -1 until the first pass copies the first pair's dvRef into it. From then
        ' on every Clear, Add, Update and GetFeature call in the loop, and the DeviceType write
        ' after it, use this one ref. The whole list is therefore built onto a single feature.
        Dim dRef As Integer = -1
        ' Declared outside the loop and reused as the For Each variable. After the loop it still
        ' names the last pair, but nothing after the loop reads it.
        Dim AP As KNXGroupAddresPair = Nothing
        ' Starts one below the array's lower bound, so the increment at the top of the first pass
        ' makes it 0. For a list of three pairs, i runs 0, 1, 2. The last value, 2, is the upper
        ' bound of DeviceSubType, so every write to the array stays in range.
        Dim i As Integer = -1
        ' i counts every pair, including ones skipped for having no group address, so each slot
        ' stays at the same position as its pair in the list.
        For Each AP In ActionPairs
            ' The increment is the first step of each pass, ahead of both the first-pass setup and
            ' the group address test. No path through the body can skip it and shift the slots of
            ' later pairs.
            i += 1


            ' This block is tested before the group address check. If the first pair has an empty
            ' GroupAddress, the feature is still cleared and may still get a Poll button. That
            ' pair adds nothing else, and its slot in DeviceSubType stays empty.
            If bSetupInterface Then
                ' Only the first pair's dvRef is read. Every pair in the list adds its graphics
                ' and controls to this one feature, and the dvRef assignment further down writes
                ' this ref back onto each pair. Several two-state pairs in one list therefore add
                ' repeated -11001/-11002/-11003 entries to the same feature, and nothing here
                ' checks for duplicates.
                dRef = AP.dvRef

                'Add Poll Verbose Status Control
                hs.ClearStatusControlsByRef(dRef)
                ' Controls and graphics are both wiped before any Add call in this run, so each
                ' call rebuilds the feature's set from the list instead of adding to what an
                ' earlier call left. This also holds on passes that add back only part of the set.
                ' For example, with iHS3Upgrade 1 a Switch pair loses its buttons here and the
                ' Switch branch adds none back.
                hs.ClearStatusGraphicsByRef(dRef)
                ' The flag is turned off straight after the wipe. If it stayed True, the next pass
                ' would clear the feature again and erase what the first pair had just added.
                bSetupInterface = False

                ' This scans the whole list, not just the current pair. Exit For keeps it to a
                ' single Poll button even when several pairs poll. The -99003 value must stay
                ' clear of the values the types below use.
                For Each igAP As KNXGroupAddresPair In ActionPairs
                    ' PollMe is read from every pair, including pairs with an empty GroupAddress.
                    ' A pair that adds nothing else can therefore still be the reason the Poll
                    ' button appears.
                    If igAP.PollMe Then
                        ' Poll is added right after the wipe and before any type branch runs, so
                        ' it is the first control the feature receives in this call. It passes
                        ' EControlUse.NotSpecified, while the two-state buttons below pass On or
                        ' Off.
                        AddVSPairs(dRef, False, enumActions.Poll, "Poll", 1, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                        ' Exit For leaves only this inner scan. The outer loop carries on and
                        ' handles the current pair's own group address below.
                        Exit For
                    End If
                Next


            End If


            'Do we have a group address
            If AP.GroupAddress <> "" Then
                ' This is assigned only in the ContainsKey branch. The Else branch throws, so the
                ' variable is never read while unassigned.
                Dim GADictionaryObject As GAXML
                ' A group address missing from the dictionary aborts the whole setup with
                ' ConfigDeviceException. By then the feature's controls and graphics are already
                ' cleared, and anything earlier pairs added stays on it. The device type at the
                ' end is not written.
                If GAXMLDictionary.ContainsKey(AP.GroupAddress) Then
                    ' The key is the group address text exactly as the pair holds it, so the
                    ' lookup succeeds only for a string equal to a dictionary key. The ContainsKey
                    ' check and the Item read are two separate lookups of the same key.
                    GADictionaryObject = GAXMLDictionary.Item(AP.GroupAddress)

                    ' The name from the project file entry, not the one the pair arrived with, is
                    ' what the rename a few lines down uses.
                    AP.Name = GADictionaryObject.Name
                    ' Name and DPT on the pair are overwritten from the project file entry on
                    ' every call. Any name or type the pair carried before is lost.
                    AP.DPT = DPTtoType(GADictionaryObject.DPT)
                    ' For the first pair this writes back the value it was read from. For each
                    ' later pair, whatever ref it held before is replaced.
                    AP.dvRef = dRef
                Else
                    ' No later pair in the list is looked at, so one unknown address stops the
                    ' setup of every pair after it, even pairs whose own addresses exist.
                    Throw New ConfigDeviceException("Group Address " & AP.GroupAddress & " does Not exist in project Group Address file knx.xml")
                End If
                ' Only a fresh setup (iHS3Upgrade 0) renames the device from the project file;
                ' upgrade passes keep the current name.
                If iHS3Upgrade = 0 Then
                    ' Each pair with a group address renames the device again, so the last such
                    ' pair in the list sets the final name. For example, pairs whose project names
                    ' are "Hall light" and "Hall light status" leave the device called "Hall light
                    ' status".
                    hs.UpdatePropertyByRef(dRef, EProperty.Name, AP.Name)
                End If

                'end guard clause -- now onto business
                'Build the device and all associated features
                DeviceSubType(i) = "Undefined"

                ' The "Undefined" placeholder written just above is replaced by the action text
                ' after the Select on every path that finishes. A throw inside the Select also
                ' skips the description write, so the placeholder never reaches
                ' SubTypeDescription. The Select tests the type returned by DPTtoType, so a
                ' project DPT that maps to a type with no Case falls to Case Else.
                Select Case AP.DPT

                    ' These combinations of the graphic test and the control test hold for every
                    ' branch that uses both in their Switch form, with Action 0 or more. bControl
                    ' False with iHS3Upgrade 0 gives buttons and no images. bControl True with
                    ' iHS3Upgrade 0 gives both. iHS3Upgrade 1 gives images and no buttons.
                    ' iHS3Upgrade 2 gives both. iHS3Upgrade -1 with bControl False gives neither.
                    Case enumDataPointTypes.Switch

                        ' Graphics are skipped only when bControl is False, iHS3Upgrade is 0 or
                        ' less and Action is 0 or more. AndAlso binds tighter than OrElse, so any
                        ' one of these adds them: bControl True, a positive iHS3Upgrade, or a
                        ' negative Action. For example, with bControl False and iHS3Upgrade 0,
                        ' Action -3 adds the three images and Action 3 adds none. The same test
                        ' guards every status graphic block below.
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            ' -9999 is the value the feature is set to at the end, so this image
                            ' pairs with that initial value.
                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            ' Every two-state type adds its three images in the same order: the
                            ' unknown image first, then the -11002 image, then the -11001 image.
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            ' Graphics are matched by status value. -11002 and -11001 are the same
                            ' values the Off and On buttons below set, so the two sets of numbers
                            ' must change together.
                            Dim sgf As New StatusGraphic(sGraphicPath & "off.gif", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "on.gif", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' Controls are added when iHS3Upgrade is 2, or when it is 0 and Action is
                        ' 0 or more. With iHS3Upgrade 1 these branches add no controls, whatever
                        ' the Action. The same test is used by every branch that checks
                        ' iHS3Upgrade first.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            ' The buttons are added in the order On, Off, Toggle, with 1 as the
                            ' fourth argument and 1, 2, 3 as the fifth. Every two-state status
                            ' type below keeps this pattern and changes only the labels.
                            AddVSPairs(dRef, False, -11001, "On", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Off", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            ' Toggle is given EControlUse.Off, the same use as the Off button. No
                            ' status graphic is registered for -11003, so a feature value of
                            ' -11003 matches no image.
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        ' The graphic and control tests above read Action before this default is
                        ' set, so on the pass that sets it they see the incoming value. Only an
                        ' Undefined action is replaced; an action the caller chose is kept.
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Boolean follows Switch step for step: the same images, the same two tests
                    ' and the positive DPT default. Only the button labels, True and False,
                    ' differ.
                    Case enumDataPointTypes.Boolean

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "off.gif", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "on.gif", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' With iHS3Upgrade 1 this is False for any Action, so an upgrade pass of
                        ' that kind leaves a Boolean feature with images only.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "True", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "False", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Enable repeats the Switch pattern of images, tests and positive default,
                    ' with Enable and Disable as its labels.
                    Case enumDataPointTypes.Enable

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "off.gif", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "on.gif", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Enable", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Disable", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Ramp pairs swipe-down with -11002 and swipe-up with -11001. The UpDown
                    ' branch uses the same two images the other way round.
                    Case enumDataPointTypes.Ramp

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "swipe-down.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "swipe-up.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)
                        End If

                        ' This branch uses a different test from Switch. Action above 0 adds
                        ' controls at any iHS3Upgrade. Action 0 adds them only when iHS3Upgrade is
                        ' 2. iHS3Upgrade 0 on its own is not enough. Ramp, Alarm, Binary, Step,
                        ' State, Invert, DimSendStyle, InputSource, LogicalFunction, SceneAB,
                        ' ShutterBlinds, HeatCool, PropData, LengthMm, CurrentMa, Brightness and
                        ' Angle all use this form.
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            ' Under this test, iHS3Upgrade 1 with a positive Action adds the Ramp
                            ' buttons, where the Switch test would add none. iHS3Upgrade 0 with
                            ' Action 0 adds none, where the Switch test would add all three.
                            AddVSPairs(dRef, False, -11001, "Ramp", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Hold", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        ' The default here is the negated DPT, so a type value of N is stored as
                        ' -N. Later, with that stored action, the Action < 0 clause adds graphics
                        ' and the Action > 0 test adds no controls.
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Alarm uses the away and armed-away images, the same pair Occupancy uses.
                    ' Unlike Occupancy, it takes the Action > 0 control test and the negated
                    ' default.
                    Case enumDataPointTypes.Alarm

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "away.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "armed-away.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)
                        End If
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Arm", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Disarm", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Binary has the Switch images and On/Off labels but the Action > 0 control
                    ' test and the negated default. On a fresh setup with Action 0 it gets no
                    ' buttons, and it gets images only when bControl is True.
                    Case enumDataPointTypes.Binary

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "off.gif", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "on.gif", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' A negative stored Action fails this test at every iHS3Upgrade except 2,
                        ' so once the negated default is stored, only an iHS3Upgrade 2 pass brings
                        ' the Binary buttons back.
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "On", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Off", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Step shares Ramp's images: swipe-down for -11002 and swipe-up for -11001.
                    ' Increase goes on -11001 and Decrease on -11002.
                    Case enumDataPointTypes.Step

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "swipe-down.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "swipe-up.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' Step's default is the positive DPT. If that value is above 0, a later
                        ' call that passes the stored Action meets Action > 0 and adds these
                        ' buttons at any iHS3Upgrade, including 1.
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Increase", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Decrease", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        ' Step defaults to the positive DPT, unlike the other types that use the
                        ' Action > 0 control test, which default to the negated DPT.
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' UpDown keeps the Switch form of both tests and the positive default. Only
                    ' the image assignment and the labels, Down before Up, differ from Switch.
                    Case enumDataPointTypes.UpDown

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            ' The images are swapped compared with the other two-state types
                            ' because -11001 is "Down" here. So swipe-down goes with -11001 and
                            ' swipe-up with -11002.
                            Dim sgf As New StatusGraphic(sGraphicPath & "swipe-up.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "swipe-down.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Down", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Up", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' OpenClose pairs zonerestored with -11002, which its Close button uses, and
                    ' zoneopened with -11001, which its Open button uses. It takes the Switch form
                    ' of both tests.
                    Case enumDataPointTypes.OpenClose

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "zonerestored.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "zoneopened.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Open", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Close", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Start, State, Invert, DimSendStyle, InputSource, Reset, Ack and Trigger all
                    ' use yellow for -11002 and statuswasreset for -11001. Start, Reset, Ack and
                    ' Trigger take the Switch control test; the other four take the Action > 0
                    ' test.
                    Case enumDataPointTypes.Start

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' Start-1 sits on -11001 and Start-0 on -11002, so the label's digit and
                        ' the status value are not in the same order.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Start-1", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Start-0", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' State follows the same layout as Start, with State-1 on -11001 and State-0
                    ' on -11002. Its control test and negated default are the Ramp form.
                    Case enumDataPointTypes.State

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "State-1", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "State-0", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Invert puts Inverted on -11001 and NotInverted on -11002. Otherwise it is
                    ' set up the same way as State.
                    Case enumDataPointTypes.Invert

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Inverted", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "NotInverted", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' DimSendStyle is the State layout with Style-1 and Style-0 as labels.
                    Case enumDataPointTypes.DimSendStyle

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Style-1", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Style-0", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' InputSource labels its buttons Source-1 on -11001 and Source-2 on -11002,
                    ' numbered from 1 rather than the -1/-0 labels its neighbours use.
                    Case enumDataPointTypes.InputSource

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Source-1", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Source-2", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Reset uses the Switch form of both tests and the positive default, with the
                    ' yellow and statuswasreset images.
                    Case enumDataPointTypes.Reset

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' Reset has a single button, with no second state or Toggle, although it
                        ' still gets both two-state images.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Reset", 1, 1, EControlType.Button, -1, EControlUse.On)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Ack is set up exactly like Reset, including the single -11001 button, and
                    ' only the label differs.
                    Case enumDataPointTypes.Ack

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        ' Ack, like Reset, has only one button.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Ack", 1, 1, EControlType.Button, -1, EControlUse.On)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Trigger has the same images as Reset but the full three-button set, with
                    ' NoTrigger on -11002.
                    Case enumDataPointTypes.Trigger

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "yellow.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "statuswasreset.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Trigger", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "NoTrigger", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Occupancy shares Alarm's images but takes the Switch form of both tests and
                    ' the positive default, so a fresh setup with Action 0 and bControl False adds
                    ' its three buttons.
                    Case enumDataPointTypes.Occupancy

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "away.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "armed-away.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Occupied", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Unoccupied", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' WindowDoor puts Door on -11001 with the windowopen image and Window on
                    ' -11002 with windowclosed.
                    Case enumDataPointTypes.WindowDoor

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "windowclosed.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "windowopen.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -11001, "Door", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Window", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' LogicalFunction and SceneAB both use Scene-Pressed-2 for -11002 and
                    ' Scene-Pressed-3 for -11001. Both take the Action > 0 control test and the
                    ' negated default.
                    Case enumDataPointTypes.LogicalFunction

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "Scene-Pressed-2.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "Scene-Pressed-3.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Logical-1", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Logical-0", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' SceneAB lists Scene B first, on -11001, and Scene A second, on -11002.
                    Case enumDataPointTypes.SceneAB

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "Scene-Pressed-2.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "Scene-Pressed-3.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Scene B", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Scene A", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' ShutterBlinds shows Garage-Closed for -11002, which its Shutters button
                    ' uses, and Garage-Closing for -11001, which its Blinds button uses.
                    Case enumDataPointTypes.ShutterBlinds

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "Garage-Closed.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "Garage-Closing.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Blinds", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Shutters", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' HeatCool matches images to buttons by name: Heat.png with the Heat button on
                    ' -11001, and Cool.png with the Cool button on -11002.
                    Case enumDataPointTypes.HeatCool

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic(sGraphicPath & "unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgf As New StatusGraphic(sGraphicPath & "Cool.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgf)

                            Dim sgt As New StatusGraphic(sGraphicPath & "Heat.png", -11001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgt)

                        End If

                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then
                            AddVSPairs(dRef, False, -11001, "Heat", 1, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -11002, "Cool", 1, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -11003, "Toggle", 1, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' These Control branches have no graphic block, so bControl has no effect on
                    ' them; only iHS3Upgrade and Action decide. Their buttons pass 2 as the fourth
                    ' argument, where the status types pass 1.
                    Case enumDataPointTypes.Switch_Control

                        ' The Control types add buttons only, never status graphics, and use the
                        ' -2100x values instead of the -1100x values that the status types share.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_On", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_Off", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Boolean_Control matches Switch_Control except for its True/False labels.
                    ' Both keep the positive default.
                    Case enumDataPointTypes.Boolean_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_True", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_False", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    Case enumDataPointTypes.Enable_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Enable", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_Disable", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If
                        ' From Enable_Control down, the Control types default to the negated DPT.
                        ' Switch_Control and Boolean_Control default to the positive DPT.
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Unlike the Ramp status type, Ramp_Control takes the Switch form of the
                    ' control test, so a fresh setup with Action 0 adds its three buttons.
                    Case enumDataPointTypes.Ramp_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Ramp", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoRamp", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Alarm_Control and the Control types after it use the same
                    ' -21001/-21002/-21003 set, and only their labels differ.
                    Case enumDataPointTypes.Alarm_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Alarm", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoAlarm", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.Binary_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_1", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_0", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.Step_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Step", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoStep", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Direction1_Control and Direction2_Control differ only in their labels. Both
                    ' write the same three values.
                    Case enumDataPointTypes.Direction1_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Direction1", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoDirection1", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.Direction2_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Direction2", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoDirection2", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.Start_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Start", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoStart", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.State_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_State", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoState", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.Invert_Control

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -21001, "Control_Invert", 2, 1, EControlType.Button, -1, EControlUse.On)
                            AddVSPairs(dRef, False, -21002, "Control_NoInvert", 2, 2, EControlType.Button, -1, EControlUse.Off)
                            AddVSPairs(dRef, False, -21003, "Control_Toggle", 2, 3, EControlType.Button, -1, EControlUse.Off)
                        End If

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Like the Control types, this branch has no graphic block, so bControl has no
                    ' effect. Stop is the only button added here with EControlUse.Dim.
                    Case enumDataPointTypes.Dimming_Step
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            ' StepType adds the step controls before the Stop button. Stop uses
                            ' -34000, step code 0, for dimming and blinds alike.
                            StepType(dRef)
                            AddVSPairs(dRef, False, -34000, "Stop", 2, 2, EControlType.Button, -1, EControlUse.Dim)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Blinds_Step is set up exactly like Dimming_Step, including the shared -34000
                    ' Stop and the positive default; only the case label differs.
                    Case enumDataPointTypes.Blinds_Step

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            StepType(dRef)
                            AddVSPairs(dRef, False, -34000, "Stop", 2, 2, EControlType.Button, -1, EControlUse.Dim)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' TextType gets only the ref, so no length or range is passed for the one-byte
                    ' text type.
                    Case enumDataPointTypes.OneOctet_Ascii
                        ' A text input is added first. The graphic is a range from 0 to 32767 with
                        ' one image, not the two-state set.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then TextType(dRef)
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            ' This graphic's range starts at 0, so the -9999 written at the end of
                            ' the pass matches no image until a value from 0 to 32767 is set.
                            Dim sgu As New StatusGraphic(sGraphicPath & "partitionbusy.png", 0, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    Case enumDataPointTypes.OneOctet_Scale100
                        ' When IsColorPicker is true, nothing is added and Action is left as
                        ' passed in, so the recorded subtype is the value before defaulting. The
                        ' check receives the whole list, not only this pair.
                        If Not IsColorPicker(dRef, ActionPairs) Then

                            ' For 0 to 100 the icons scale to the same maximum as the slider.
                            If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then LuminanceIcons(dRef, 100)
                            If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SliderType(dRef, 100)

                            If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT
                        End If

                    ' Like Scale100, this branch checks IsColorPicker against the same ref and the
                    ' whole pair list before adding anything.
                    Case enumDataPointTypes.OneOctet_Scale360
                        If Not IsColorPicker(dRef, ActionPairs) Then

                            ' This is the same as the 0 to 100 case with a 360 maximum, added in
                            ' the opposite order. It is also skipped for colour picker pairs.
                            If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SliderType(dRef, 360)
                            ' The icons get 360 as their maximum, the same number the slider above
                            ' was given.
                            If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then LuminanceIcons(dRef, 360)

                            If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT
                        End If

                    Case enumDataPointTypes.OneOctet_Scale255
                        ' Scale255, Tariff and Unscaled all get a 0 to 255 slider and icons, but
                        ' only Scale255 defaults to the negated DPT.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SliderType(dRef, 255)
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then LuminanceIcons(dRef, 255)

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Tariff is set up like Scale255, with the same slider, icons and 0 to 255
                    ' limit, but keeps the positive default.
                    Case enumDataPointTypes.OneOctet_Tariff
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SliderType(dRef, 255)
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then LuminanceIcons(dRef, 255)

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Unscaled matches Tariff in every step, including the positive default.
                    Case enumDataPointTypes.OneOctet_Unscaled
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SliderType(dRef, 255)
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then LuminanceIcons(dRef, 255)

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' The graphic block comes before the number input in these one-byte signed
                    ' types, the reverse of the text and slider types above.
                    Case enumDataPointTypes.OneOctet_Signed_Percent
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            ' No image is registered for -9999 here, so after the reset at the end
                            ' of the pass this feature shows no image until its value is -11002.
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        ' -128 to 127 is the signed 8-bit range. The single counters.png graphic
                        ' is tied to the value -11002, not to a range.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -128, 127)

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Signed_Count is set up exactly like Signed_Percent: one counters image on
                    ' -11002, a -128 to 127 input and the positive default.
                    Case enumDataPointTypes.OneOctet_Signed_Count
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -128, 127)

                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' StatusWithMode uses the same image and -128 to 127 input as the two signed
                    ' types above, but with the negated default.
                    Case enumDataPointTypes.OneOctet_StatusWithMode
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -11002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -128, 127)

                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Unsigned
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If

                        ' The input allows 0 to 65535, the unsigned 16-bit range, while the
                        ' graphic covers -32768 to 32767.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 65535)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' The six time-period types share one branch, with the same graphic, the same
                    ' 0 to 65535 input and the same positive DPT default.
                    Case enumDataPointTypes.TwoOctet_TimePeriodMsec,
                             enumDataPointTypes.TwoOctet_TimePeriod10Msec,
                             enumDataPointTypes.TwoOctet_TimePeriod100Msec,
                             enumDataPointTypes.TwoOctet_TimePeriodSec,
                             enumDataPointTypes.TwoOctet_TimePeriodMin,
                             enumDataPointTypes.TwoOctet_TimePeriodHrs

                        ' The six time-period types use timers.png over -32768 to 32767, a range
                        ' that contains the -9999 written at the end, so the image shows straight
                        ' after setup.
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "timers.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 65535)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    Case enumDataPointTypes.TwoOctet_PropData
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "cyan.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        ' Cyan number types use the Action > 0 control test and the negated DPT
                        ' default.
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then NumberType(dRef, 0, 65535)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' LengthMm is set up exactly like PropData: the cyan image, the Action > 0
                    ' test for a 0 to 65535 input and the negated default.
                    Case enumDataPointTypes.TwoOctet_LengthMm
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "cyan.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then NumberType(dRef, 0, 65535)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' CurrentMa repeats the PropData setup unchanged.
                    Case enumDataPointTypes.TwoOctet_CurrentMa
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "cyan.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then NumberType(dRef, 0, 65535)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Brightness repeats the PropData setup unchanged.
                    Case enumDataPointTypes.TwoOctet_Brightness
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "cyan.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then NumberType(dRef, 0, 65535)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Signed
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        ' -32768 to 32767 is the signed 16-bit range, and the graphic uses the
                        ' same limits.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -32768, 32767)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Percent matches Signed: the counters image and a -32768 to 32767 input with
                    ' the Switch form of the test and the positive default.
                    Case enumDataPointTypes.TwoOctet_Percent
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -32768, 32767)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Angle uses the same image and limits as Signed and Percent, but takes the
                    ' Action > 0 test and the negated default, so a fresh setup with Action 0 adds
                    ' no input.
                    Case enumDataPointTypes.TwoOctet_Angle
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", -32768, 32767)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If AP.Action > 0 OrElse iHS3Upgrade = 2 Then NumberType(dRef, -32768, 32767)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' TemperatureIcons is passed only the ref, so unlike LuminanceIcons no upper
                    ' limit reaches the icon setup.
                    Case enumDataPointTypes.TwoOctet_Value_Temp
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then TemperatureIcons(dRef)
                        ' 670760 is the upper limit shared by the two-byte value types below. Keep
                        ' the input limits and graphic ranges in step when changing it.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -273, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' TempD and TempA share the temperature icons and a symmetric -670760 to
                    ' 670760 input, and both default to the negated DPT.
                    Case enumDataPointTypes.TwoOctet_Value_TempD
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then TemperatureIcons(dRef)
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_TempA
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then TemperatureIcons(dRef)
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Lux uses LuminanceIcons with an explicit maximum, where the temperature
                    ' types call TemperatureIcons with none.
                    Case enumDataPointTypes.TwoOctet_Value_Lux
                        ' The icons scale to 670760, while the input accepts the full Int32 range.
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then LuminanceIcons(dRef, 670760)
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -2147483648, 2147483647)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_WindSpeed
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            ' The range starts at 0, so the -9999 written at the end of the pass
                            ' matches no image for wind speed.
                            Dim sgu As New StatusGraphic(sGraphicPath & "timers.png", 0, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Pressure, Humidity and AirQuality each use a 0 to 670760 image and input
                    ' like WindSpeed and differ only in the image file.
                    Case enumDataPointTypes.TwoOctet_Value_Pressure
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "alarmco.png", 0, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_Humidity
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "water.gif", 0, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_AirQuality
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "daytime.png", 0, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Volt, Current and KelvinPercent use a symmetric -670760 to 670760 range,
                    ' which contains -9999, so their image shows straight after the reset at the
                    ' end.
                    Case enumDataPointTypes.TwoOctet_Value_Volt
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "electricity.gif", -670760, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_Current
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "electricity.gif", -670760, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_KelvinPercent
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "cool.png", -670760, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Power and power density share one branch with identical setup.
                    Case enumDataPointTypes.TwoOctet_Value_Power, enumDataPointTypes.TwoOctet_Value_PowerDensity
                        ' Power and PowerDensity use the electricity image over the same symmetric
                        ' range as Volt and Current.
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "electricity.gif", -670760, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' VolumeFlow and Rain also use the symmetric range, with pump-on and water
                    ' images respectively.
                    Case enumDataPointTypes.TwoOctet_Value_VolumeFlow
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "pump-on.png", -670760, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_Rain
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "water.gif", -670760, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -670760, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.TwoOctet_Value_TempF
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then TemperatureIcons(dRef)
                        ' This is the only input here with a fractional lower limit. The upper
                        ' limit matches the other two-byte value types.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -459.6, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' WindSpeedKMH repeats the WindSpeed setup, including the 0-based range that
                    ' excludes -9999.
                    Case enumDataPointTypes.TwoOctet_Value_WindSpeedKMH
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "timers.png", 0, 670760)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 670760)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    Case enumDataPointTypes.ThreeOctet_Time_Of_Day
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", 0, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        ' 16777215 is 2^24 - 1, the largest value three bytes hold. The graphic
                        ' covers up to Int32.MaxValue.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 16777215)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' The date input stops at 2097151, lower than the 16777215 the time-of-day
                    ' type allows. Both share the same counters image up to Int32.MaxValue.
                    Case enumDataPointTypes.ThreeOctet_Date
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", 0, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        ' 2097151 is 2^21 - 1.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 2097151)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' Graphic and input here share the same 0 to Int32.MaxValue limits, and the
                    ' default is positive.
                    Case enumDataPointTypes.FourOctet_Unsigned
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", 0, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 2147483647)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' The signed and energy counter types share one branch. Both the graphic and
                    ' the input use the full Int32 range.
                    Case enumDataPointTypes.FourOctet_Signed,
                        enumDataPointTypes.FourOctet_ActiveEnergy,
                        enumDataPointTypes.FourOctet_ApperantEnergy,
                        enumDataPointTypes.FourOctet_ReactiveEnergy,
                        enumDataPointTypes.FourOctet_ActiveEnergyKWH,
                        enumDataPointTypes.FourOctet_ApparantEnergyKVAH,
                        enumDataPointTypes.FourOctet_ReactiveEnergyKVARH

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "electricity.gif", -2147483648, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -2147483648, 2147483647)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' The numeric range catches every enum value from 14000 to 14079 in one
                    ' branch. The input limits are Single.MinValue and Single.MaxValue, while the
                    ' graphic stops at the Int32 limits.
                    Case 14000 To 14079
                        ' Select Case takes the first Case that matches, so a listed type whose
                        ' value falls in 14000 to 14079 is handled by its own Case if that Case
                        ' comes earlier. A listed type that appears only after this line never
                        ' reaches its own branch.
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "cyan.png", -2147483648, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, -3.4028234663852886E+38, 3.4028234663852886E+38)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Because of first-match order, this branch runs only if AccessData's value
                    ' lies outside 14000 to 14079. It uses a 0 to Int32.MaxValue image and input
                    ' with the negated default.
                    Case enumDataPointTypes.FourOctet_AccessData
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "counters.png", 0, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 2147483647)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Both string types take a text input. The graphic spans the whole Int32 range
                    ' so that any value shows the same image.
                    Case enumDataPointTypes.Ascii_String, enumDataPointTypes.Ascii_8859_String
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "partitionbusy.png", -2147483648, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        ' The text input is added after the graphic here, while OneOctet_Ascii
                        ' adds its text input first.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then TextType(dRef)
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    Case enumDataPointTypes.OneOctet_Scene_Number
                        ' The scene input is added before the graphics. These use a fixed image
                        ' path instead of sGraphicPath. Values 1 to 64 show pressed and -64 to -1
                        ' show released, so 0 matches neither.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SceneType(dRef)
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            ' Both scene images are registered whether the feature came from a
                            ' Scene_Number or a Scene_Control pair, so the two types look the
                            ' same.
                            Dim sgu As New StatusGraphic("/images/HomeSeer/status/Scene-Pressed-1.png", 1, 64)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                            Dim sgt As New StatusGraphic("/images/HomeSeer/status/Scene-Released.png", -64, -1)
                            hs.AddStatusGraphicToFeature(dRef, sgt)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    Case enumDataPointTypes.OneOctet_Scene_Control
                        ' This sets up the same buttons and graphics as the scene number type.
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then SceneType(dRef)
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic("/images/HomeSeer/status/Scene-Pressed-1.png", 1, 64)
                            hs.AddStatusGraphicToFeature(dRef, sgu)

                            Dim sgt As New StatusGraphic("/images/HomeSeer/status/Scene-Released.png", -64, -1)
                            hs.AddStatusGraphicToFeature(dRef, sgt)
                        End If
                        If AP.Action = enumActions.Undefined Then AP.Action = AP.DPT

                    ' DateTime uses timers.png over 0 to Int32.MaxValue, which excludes -9999, and
                    ' the negated default.
                    Case enumDataPointTypes.FourOctet_DateTime
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic(sGraphicPath & "timers.png", 0, 2147483647)
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then NumberType(dRef, 0, 2147483647)
                        If AP.Action = enumActions.Undefined Then AP.Action = 0 - AP.DPT

                    ' Building mode uses its own -44001 to -44003 values, one image per button
                    ' value plus the unknown image on -9999, all from the fixed status image path.
                    Case enumDataPointTypes.OneOctet_Building_Mode
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic("/images/HomeSeer/status/unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                            Dim sgb As New StatusGraphic("/images/HomeSeer/status/auto-mode.png", -44001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgb)
                            Dim sgbp As New StatusGraphic("/images/HomeSeer/status/home.png", -44002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgbp)
                            Dim sgba As New StatusGraphic("/images/HomeSeer/status/away.png", -44003, "")
                            hs.AddStatusGraphicToFeature(dRef, sgba)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            ' The label is the enum member name with its prefix removed, so
                            ' BuildingMode_InUse becomes "InUse". Renaming the member changes the
                            ' button text.
                            AddVSPairs(dRef, False, -44001, enumActions.BuildingMode_InUse.ToString.Replace("BuildingMode_", ""), 1, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, False, -44002, enumActions.BuildingMode_NotUsed.ToString.Replace("BuildingMode_", ""), 1, 2, EControlType.Button, -1, EControlUse.NotSpecified)
                            ' The third button passes True as the second argument and 2, 1 as the
                            ' row-like pair, where the first two pass False and 1, 1 and 1, 2. The
                            ' same split appears in the occupancy and HVAC branches.
                            AddVSPairs(dRef, True, -44003, enumActions.BuildingMode_Protection.ToString.Replace("BuildingMode_", ""), 2, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                        End If
                        ' Exit Select keeps a negative Action. Any other value, including a
                        ' positive one the caller set, is replaced by the DPT. The subtype is
                        ' still recorded after the Select, because Exit Select only leaves this
                        ' Case.
                        If AP.Action < 0 Then Exit Select
                        ' Unlike the branches above, this line runs for any non-negative Action,
                        ' not only Undefined, so a positive Action the caller set is overwritten.
                        AP.Action = AP.DPT

                    ' Occupancy mode follows the building mode layout with -45001 to -45003, home,
                    ' userclosing and away images, and the same three-button split.
                    Case enumDataPointTypes.OneOctet_Occupancy_Mode
                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then
                            Dim sgu As New StatusGraphic("/images/HomeSeer/status/unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                            Dim sgb As New StatusGraphic("/images/HomeSeer/status/home.png", -45001, "")
                            hs.AddStatusGraphicToFeature(dRef, sgb)
                            Dim sgbp As New StatusGraphic("/images/HomeSeer/status/userclosing.png", -45002, "")
                            hs.AddStatusGraphicToFeature(dRef, sgbp)
                            Dim sgba As New StatusGraphic("/images/HomeSeer/status/away.png", -45003, "")
                            hs.AddStatusGraphicToFeature(dRef, sgba)
                        End If
                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            AddVSPairs(dRef, False, -45001, enumActions.OccupancyMode_Occupied.ToString.Replace("OccupancyMode_", ""), 1, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, False, -45002, enumActions.OccupancyMode_Standby.ToString.Replace("OccupancyMode_", ""), 1, 2, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, True, -45003, enumActions.OccupancyMode_NotOccupied.ToString.Replace("OccupancyMode_", ""), 2, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                        End If
                        ' This follows the same rule as building mode: a negative Action is kept
                        ' and anything else becomes the DPT.
                        If AP.Action < 0 Then Exit Select
                        AP.Action = AP.DPT


                    ' HVAC mode has seven buttons on -43001 to -43007. The first two pass False,
                    ' and the other five pass True with arguments from 2, 1 to 3, 2.
                    Case enumDataPointTypes.OneOctet_HVAC_Mode

                        If Not (bControl = False AndAlso iHS3Upgrade <= 0) OrElse bControl = False AndAlso AP.Action < 0 Then

                            Dim sgu As New StatusGraphic("/images/HomeSeer/status/unknown.png", -9999, "")
                            hs.AddStatusGraphicToFeature(dRef, sgu)
                            ' Graphics cover only -43003 to -43007. Next and Previous (-43001,
                            ' -43002) get buttons but no image.
                            Dim sgb As New StatusGraphic("/images/HomeSeer/status/auto-mode.png", -43003, "")
                            hs.AddStatusGraphicToFeature(dRef, sgb)
                            Dim sgbp As New StatusGraphic("/images/HomeSeer/status/home.png", -43004, "")
                            hs.AddStatusGraphicToFeature(dRef, sgbp)
                            Dim sgba As New StatusGraphic("/images/HomeSeer/status/away.png", -43005, "")
                            hs.AddStatusGraphicToFeature(dRef, sgba)
                            Dim sglc As New StatusGraphic("/images/HomeSeer/status/cool.png", -43006, "")
                            hs.AddStatusGraphicToFeature(dRef, sglc)
                            Dim sglbp As New StatusGraphic("/images/HomeSeer/status/armed-away.png", -43007, "")
                            hs.AddStatusGraphicToFeature(dRef, sglbp)
                        End If

                        If iHS3Upgrade = 2 OrElse iHS3Upgrade = 0 AndAlso AP.Action >= 0 Then
                            ' Next and Previous use the plain prefix Replace. Their labels come
                            ' from the enum names, so renaming a TStatMode member changes the
                            ' button text.
                            AddVSPairs(dRef, False, -43001, enumActions.TStatMode_Next.ToString.Replace("TStatMode_", ""), 1, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, False, -43002, enumActions.TStatMode_Previous.ToString.Replace("TStatMode_", ""), 1, 2, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, True, -43003, enumActions.TStatMode_Auto.ToString.Replace("TStatMode_", ""), 2, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, True, -43004, enumActions.TStatMode_Comfort.ToString.Replace("TStatMode_", ""), 2, 2, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, True, -43005, enumActions.TStatMode_Standby.ToString.Replace("TStatMode_", ""), 2, 3, EControlType.Button, -1, EControlUse.NotSpecified)
                            AddVSPairs(dRef, True, -43006, enumActions.TStatMode_Economy.ToString.Replace("TStatMode_", ""), 3, 1, EControlType.Button, -1, EControlUse.NotSpecified)
                            ' The extra Replace turns TStatMode_Building_Protection into "Building
                            ' Protection"; the other labels have no underscore left after the
                            ' prefix is removed.
                            AddVSPairs(dRef, True, -43007, enumActions.TStatMode_Building_Protection.ToString.Replace("TStatMode_", "").Replace("_", " "), 3, 2, EControlType.Button, -1, EControlUse.NotSpecified)
                        End If

                        ' This follows the same rule as building mode: a negative Action is kept
                        ' and anything else becomes the DPT.
                        If AP.Action < 0 Then Exit Select

                        ' Any non-negative Action ends as the DPT, the same as in the building and
                        ' occupancy mode branches.
                        AP.Action = AP.DPT

                    ' A type not listed adds no graphics or controls. Its Action is still recorded
                    ' without defaulting, and the feature is still reset below.
                    Case Else

                        'Nop handle only know DPTS

                End Select

                ' The action is recorded after defaulting, so types that default to the negated
                ' DPT show a negative number here. This line runs for every pair with a group
                ' address, including pairs that left the Select early or matched no Case.
                DeviceSubType(i) = AP.Action.ToString

                'One last thing - set the new feature to the correct initial value
                Dim feature As HsFeature = hs.GetFeatureByRef(dRef)
                ' This runs once for each pair with a group address, so with several pairs it
                ' repeats on the same feature. The feature is the host's copy, so the flag is
                ' written back.
                feature.AddMiscFlag(EMiscFlag.ShowValues)
                ' The property is written with EMiscFlag.ShowValues alone, as the value passed
                ' here, not with the feature object's combined flags.
                hs.UpdatePropertyByRef(dRef, EProperty.MiscFlag, EMiscFlag.ShowValues)
                ' -9999 matches the unknown.png graphic of the two-state types, so those show
                ' unknown until a real value is set. Some types use a range graphic instead. If
                ' the range contains -9999, as -32768 to 32767 does, that range's image shows. If
                ' it does not, as with 0 to 670760, no graphic matches.
                hs.UpdateFeatureValueByRef(dRef, -9999)
                ' LastChange is stamped with local time on each pair's pass.
                hs.UpdatePropertyByRef(dRef, EProperty.LastChange, Now)
            End If
        Next
        ' Written once after the loop, covering the whole list, to the first pair's feature. With
        ' an empty list the loop never runs: dRef stays -1, DeviceSubType is empty, and the update
        ' below targets ref -1.
        hsTI.ApiType = EApiType.Feature
        ' Type and SubType are both fixed at 0 for every list, so only the description text tells
        ' devices with different pair lists apart.
        hsTI.Type = 0
        ' For example, three pairs whose Action text is A, none (no group address) and B give
        ' IFACE_NAME, a space, then "A;;B". The empty middle entry keeps positions aligned with
        ' the pair list.
        hsTI.SubTypeDescription = IFACE_NAME & " " & Join(DeviceSubType, ";")
        ' The per-pair actions live only in the joined description string above, so code that
        ' reads them back has to split on ";" and keep empty entries to stay aligned with the pair
        ' list.
        hsTI.SubType = 0

        ' One DeviceType covers every pair in the list, with Type and SubType left at 0; the
        ' per-pair actions are carried only in the description.
        hs.UpdatePropertyByRef(dRef, EProperty.DeviceType, hsTI)
    End Sub


End Module
