' Builds, rebuilds and fills the main window's generated panels: group boxes, toggle-button
' groups, sliders, voice labels and an on-screen keyboard, plus the general device-information
' labels. Each Add routine takes a number from wdwMain.ctrlCounter and registers control names
' such as "Slider3", "Button3_1" and "lblSlider3" with the window, so that UpdateSlider and
' UpdateButton can find them later through FindName. WipeControls releases those names, clears the
' grids and resets the counter; it must run before a panel is rebuilt, because WPF's RegisterName
' throws on a name that is already registered. A 100 ms timer sends a short fixed series of SysEx
' requests and then restarts the window's ID timer. RcvVersionCPU1 and RcvVersionCPU2 turn reply
' bytes into serial, hardware, bootloader and firmware text.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Shapes

Public Class ModelCommon
#Region "Form Variables"
    ''' <summary>
    ''' Evaluated when the instance is constructed and takes the first open window of the
    ''' application, so an instance should only be created once the main window exists.
    ''' </summary>
    Public wdwMain As MainWindow = Application.Current.Windows(0)
    ''' <summary>
    ''' The constructor sets only the handler and the interval; the timer does nothing until
    ''' something calls Start on it.
    ''' </summary>
    Public timerMidiParamFetch As New DispatcherTimer
#End Region

#Region "Class variables"
    ''' <summary>
    ''' Position in the tick sequence: 0 while idle, 1 to 6 while fetching, and set back to 0 at the
    ''' last step.
    ''' </summary>
    Protected MidiParamFetchCounter As Integer = 0
#End Region

#Region "Class initialization"
    Public Sub New()
        AddHandler timerMidiParamFetch.Tick, AddressOf timerMidiParamFetch_Tick
        timerMidiParamFetch.Interval = TimeSpan.FromMilliseconds(100)
    End Sub
#End Region


    ''' <summary>
    ''' Each tick moves one step: steps 1 to 5 each send one SysEx message, and step 6 ends the run,
    ''' so a full run takes six ticks, about 600 ms.
    ''' </summary>
    Private Sub timerMidiParamFetch_Tick()

        ' First, we get the poly mode
        MidiParamFetchCounter += 1
        Select Case MidiParamFetchCounter
            Case 1
                wdwMain.MidiOut({&HF0, &H0, &H21, &H6A, 0, &H12, &HF7})
            Case 2
                wdwMain.MidiOut({&HF0, &H0, &H21, &H6A, 1, &H12, &HF7})
                ' Jumping the counter to 5 means the next tick raises it to 6 and ends the run, so
                ' steps 3 to 5 are skipped. For example, with Model 10 only two messages go out
                ' and the third tick stops the timer; with Model 20 all five are sent.
                If wdwMain.mySynth.Model < 16 Then MidiParamFetchCounter = 5    ' If its below model 16, poly mode query is useless.
            Case 3
                ' Steps 3 to 5 put the current model number into the fifth byte, where steps 1 and
                ' 2 used the fixed values 0 and 1.
                wdwMain.MidiOut({&HF0, &H0, &H21, &H6A, wdwMain.mySynth.Model, &H10, &HF7})
            Case 4
                wdwMain.MidiOut({&HF0, &H0, &H21, &H6A, wdwMain.mySynth.Model, &H20, &HF7})
            Case 5
                wdwMain.MidiOut({&HF0, &H0, &H21, &H6A, wdwMain.mySynth.Model, &H22, &HF7})
            Case 6
                ' Cleaning up and restarting the ID Loop
                timerMidiParamFetch.Stop()
                ' Resetting the counter before the ID timer resumes lets the next Start of this
                ' timer begin again at step 1.
                MidiParamFetchCounter = 0
                wdwMain.timerMidiID.Start()
        End Select
    End Sub

    ''' <summary>
    ''' Clears only the model text and the info background; the version labels keep their content.
    ''' </summary>
    Public Sub WipeGeneralInformation()
        wdwMain.lblGeneralModel.Content = ""
        wdwMain.gridGeneralInfo.Background = Nothing
    End Sub

    ''' <summary>
    ''' Blanks every version field of both CPUs and hides the second CPU's captions, leaving one
    ''' generic "CPU" heading.
    ''' </summary>
    Public Sub UpdateGeneralInformationNoDevice()
        wdwMain.lblGeneralModel.Content = "(no device found)"
        wdwMain.lblGeneralBL1.Content = ""
        wdwMain.lblGeneralHW1.Content = ""
        wdwMain.lblGeneralFW1.Content = ""
        wdwMain.lblGeneralSN1.Content = ""
        wdwMain.lblGeneralBL2.Content = ""
        wdwMain.lblGeneralHW2.Content = ""
        wdwMain.lblGeneralFW2.Content = ""
        wdwMain.lblGeneralSN2.Content = ""
        wdwMain.lblGeneralMidiCh.Content = ""
        wdwMain.lblCPU1.Content = "CPU"
        wdwMain.lblCPU2.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_1.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_2.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_3.Visibility = Visibility.Hidden
        wdwMain.lblCPU2_4.Visibility = Visibility.Hidden
    End Sub

    Public Sub UpdateGeneralInformationUnknown()
        ' Runs the no-device reset first, so that the model text set on the next line is not
        ' overwritten.
        UpdateGeneralInformationNoDevice()
        wdwMain.lblGeneralModel.Content = "(unknown device)"
    End Sub

    ''' <summary>
    ''' Names must be released before the children are removed and before ctrlCounter goes back to
    ''' 0; otherwise the next build would reuse names such as "Slider0" that are still registered,
    ''' and RegisterName would throw.
    ''' </summary>
    Public Sub WipeControls()
        ' first, we unregister the existing controls
        For Each grp As GroupBox In wdwMain.gridControls.Children.OfType(Of GroupBox)()
            With grp
                ' Each group box made by AddGroupBox holds a Grid as its content, and that grid
                ' carries the registered group name.
                Dim grid As Grid = .Content

                ' Dirty fix! Scrollbars don't have any names, they are automatically created with blank names, throwing errors.
                ' Not bothering with that nonsense, just doing "on error resume next" to make it work
                On Error Resume Next
                For Each slider As Slider In grid.Children.OfType(Of Slider)()
                    wdwMain.UnregisterName(slider.Name)
                Next

                For Each button As Primitives.ToggleButton In grid.Children.OfType(Of Primitives.ToggleButton)()
                    wdwMain.UnregisterName(button.Name)
                Next

                For Each lbl As Label In grid.Children.OfType(Of Label)()
                    wdwMain.UnregisterName(lbl.Name)
                Next
                On Error GoTo 0

                ' This runs after error trapping is switched off, because AddGroupBox always
                ' registers the grid's name.
                wdwMain.UnregisterName(grid.Name)
            End With
        Next
        ' Controls added with no group stand straight in gridControls; their names are released too.
        On Error Resume Next
        ' The group boxes also match Control in this loop. Their "grp" names were never
        ' registered, so UnregisterName raises an error for them, and Resume Next moves the loop
        ' on to the next control.
        For Each ctl As Control In wdwMain.gridControls.Children.OfType(Of Control)()
            wdwMain.UnregisterName(ctl.Name)
        Next
        On Error GoTo 0
        ' Clearing the panel removes the group boxes, and with them every control nested inside
        ' them.
        wdwMain.gridControls.Children.Clear()

        With wdwMain.gridModulation

            ' Dirty fix! Scrollbars don't have any names, they are automatically created with blank names, throwing errors.
            ' Not bothering with that nonsense, just doing "on error resume next" to make it work
            On Error Resume Next
            For Each slider As Slider In .Children.OfType(Of Slider)()
                wdwMain.UnregisterName(slider.Name)
            Next

            For Each button As Primitives.ToggleButton In .Children.OfType(Of Primitives.ToggleButton)()
                wdwMain.UnregisterName(button.Name)
            Next

            For Each lbl As Label In .Children.OfType(Of Label)()
                wdwMain.UnregisterName(lbl.Name)
            Next
            On Error GoTo 0

        End With
        wdwMain.gridModulation.Children.Clear()

        ' Voice labels were registered as "lblVoice" plus the voice id by AddVoice; the Label loop
        ' here releases those names.
        With wdwMain.gridVoices

            ' Dirty fix! Scrollbars don't have any names, they are automatically created with blank names, throwing errors.
            ' Not bothering with that nonsense, just doing "on error resume next" to make it work
            On Error Resume Next
            For Each slider As Slider In .Children.OfType(Of Slider)()
                wdwMain.UnregisterName(slider.Name)
            Next

            For Each button As Primitives.ToggleButton In .Children.OfType(Of Primitives.ToggleButton)()
                wdwMain.UnregisterName(button.Name)
            Next

            For Each lbl As Label In .Children.OfType(Of Label)()
                wdwMain.UnregisterName(lbl.Name)
            Next
            On Error GoTo 0

        End With
        wdwMain.gridVoices.Children.Clear()
        ' Restarting the numbering lets a rebuilt panel produce the same control names as before.
        wdwMain.ctrlCounter = 0
    End Sub

    ''' <summary>
    ''' Adds a fixed-height box to gridControls. Its inner grid is registered under GroupName, which
    ''' later Add calls pass as Group to place their controls inside it.
    ''' </summary>
    Public Sub AddGroupBox(HPos As Integer, VPos As Integer, Width As Integer, Caption As String, GroupName As String)
        Dim grp As New GroupBox
        Dim grd As New Grid
        Dim Height As Integer = 175

        With grp
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Margin = New Thickness(HPos, VPos, 0, 0)
            .Width = Width
            .Height = Height
            .Header = Caption
            ' Only the inner grid's name is registered with the window; this "grp" name is set on
            ' the box but never registered.
            .Name = "grp" + GroupName
        End With

        With grd
            .Name = GroupName
            wdwMain.RegisterName(.Name, grd)
        End With

        grp.Content = grd
        wdwMain.gridControls.Children.Add(grp)
    End Sub

    ''' <summary>
    ''' Makes a vertical column of toggle buttons that share one number n, plus a caption label and
    ''' a value label. Button i is named "Button{n}_{i}" and the value label "lblButton{n}";
    ''' UpdateButton relies on that pattern. With an empty Captions array the loop adds nothing, but
    ''' both labels are still added.
    ''' </summary>
    Public Sub AddButtonGrp(HPos As Integer, VPos As Integer, Captions() As String, Caption As String, Optional Group As String = "")
        Dim Count As Integer = Captions.Length
        Dim btn(Count) As Primitives.ToggleButton
        Dim Caplbl As New Label
        Dim ValueLbl As New Label
        Dim ctlCurrent As Integer = 0
        Dim grid As Grid

        ' A non-empty Group must match a name registered by an earlier AddGroupBox; FindName
        ' returns Nothing for an unknown name.
        If Group = "" Then
            grid = wdwMain.gridControls
        Else
            grid = wdwMain.FindName(Group)
        End If

        ' Reading the counter and then incrementing it gives every control group a number that no
        ' other group uses until WipeControls resets the counter.
        Dim ThisControl As Integer = wdwMain.ctrlCounter
        wdwMain.ctrlCounter += 1

        For i As Integer = 0 To Count - 1
            btn(i) = New Primitives.ToggleButton
            With btn(i)
                .HorizontalAlignment = HorizontalAlignment.Left
                .VerticalAlignment = VerticalAlignment.Top
                ' Spreads the buttons evenly over a 96-pixel band that starts 27 pixels below
                ' VPos, with each button 10 pixels above its slot centre. For example, with Count
                ' 3 and VPos 0, buttons land at 33, 65 and 97.
                ctlCurrent = VPos + 27 + ((i + 0.5) * 96 / Count) - 10
                .Margin = New Thickness(HPos, ctlCurrent, 0, 0)
                .Height = 20
                .Width = 30
                .Content = Captions(i)
                .FontSize = 8
                .Name = "Button" + ThisControl.ToString + "_" + i.ToString
                wdwMain.RegisterName(.Name, btn(i))
                ' Every button in every group goes to the same ButtonClick handler, which can tell
                ' buttons apart only by their names.
                AddHandler .Click, AddressOf wdwMain.ButtonClick

            End With
            grid.Children.Add(btn(i))
        Next

        With Caplbl
            .Foreground = Brushes.White
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            ' A 70-wide label placed at HPos-20 has its centre at HPos+15, which is the middle of
            ' the 30-wide control placed at HPos.
            .Margin = New Thickness(HPos - 20, VPos, 0, 0)
            .Width = 70
            .FontSize = 10
            .FontWeight = FontWeights.Bold
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .Content = Caption
        End With

        With ValueLbl
            .Foreground = Brushes.White
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            ' The value label sits 125 pixels below VPos, under the 100-pixel control area.
            .Margin = New Thickness(HPos - 20, VPos + 125, 0, 0)
            .Width = 70
            .FontSize = 10
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .Content = "0"
            .Name = "lblButton" + ThisControl.ToString
            wdwMain.RegisterName(.Name, ValueLbl)
        End With

        grid.Children.Add(Caplbl)
        grid.Children.Add(ValueLbl)
    End Sub

    ''' <summary>
    ''' Makes a vertical slider with a caption above it and a value label below. The slider is named
    ''' "Slider{n}" and the value label is "lbl" plus that name, which is the pairing UpdateSlider
    ''' looks up. The range defaults to 0 through 127.
    ''' </summary>
    Public Sub AddSlider(HPos As Integer, VPos As Integer, Caption As String, Optional Group As String = "", Optional MinVal As Integer = 0, Optional MaxVal As Integer = 127)
        Dim slide As New Slider
        Dim Caplbl As New Label
        Dim ValueLbl As New Label
        Dim grid As Grid

        If Group = "" Then
            grid = wdwMain.gridControls
        Else
            grid = wdwMain.FindName(Group)
        End If

        Dim ThisControl As Integer = wdwMain.ctrlCounter
        wdwMain.ctrlCounter += 1

        With Caplbl
            .Foreground = Brushes.White
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Margin = New Thickness(HPos - 20, VPos, 0, 0)
            .Width = 70
            .FontSize = 10
            .FontWeight = FontWeights.Bold
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .Content = Caption
        End With

        With slide
            .Orientation = Orientation.Vertical
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            ' The slider starts 25 pixels below the caption and is 100 high, so it ends exactly
            ' where the value label begins at VPos+125.
            .Margin = New Thickness(HPos, VPos + 25, 0, 0)
            .Height = 100
            .Width = 30

            .Name = "Slider" + ThisControl.ToString
            wdwMain.RegisterName(.Name, slide)

            ' Tick marks every 8 units, so the default 0 to 127 range shows 16 steps.
            .TickFrequency = 8
            .TickPlacement = Primitives.TickPlacement.Both

            .Minimum = MinVal
            .Maximum = MaxVal

            ' Every user drag reaches the shared SliderMove handler; UpdateSlider detaches it
            ' while it sets values from code.
            AddHandler .ValueChanged, AddressOf wdwMain.SliderMove
        End With

        With ValueLbl
            .Foreground = Brushes.White
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Margin = New Thickness(HPos - 20, VPos + 125, 0, 0)
            .Width = 70
            .FontSize = 10
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .Content = "0"
            .Name = "lblSlider" + ThisControl.ToString
            wdwMain.RegisterName(.Name, ValueLbl)
        End With

        grid.Children.Add(Caplbl)
        grid.Children.Add(slide)
        grid.Children.Add(ValueLbl)
    End Sub

    ''' <summary>
    ''' Horizontal version of AddSlider that uses the same naming, so UpdateSlider works for it
    ''' unchanged.
    ''' </summary>
    Public Sub AddHSlider(HPos As Integer, VPos As Integer, Caption As String, Optional Group As String = "", Optional MinVal As Integer = 0, Optional MaxVal As Integer = 127)
        Dim slide As New Slider
        Dim Caplbl As New Label
        Dim ValueLbl As New Label
        Dim grid As Grid

        If Group = "" Then
            grid = wdwMain.gridControls
        Else
            grid = wdwMain.FindName(Group)
        End If

        Dim ThisControl As Integer = wdwMain.ctrlCounter
        wdwMain.ctrlCounter += 1

        With Caplbl
            .Foreground = Brushes.White
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            ' The 70-wide label at HPos+15 has its centre at HPos+50, the middle of the 100-wide
            ' horizontal slider.
            .Margin = New Thickness(HPos + 15, VPos, 0, 0)
            .Width = 70
            .FontSize = 10
            .FontWeight = FontWeights.Bold
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .Content = Caption
        End With

        With slide
            .Orientation = Orientation.Horizontal
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Margin = New Thickness(HPos, VPos + 35, 0, 0)
            .Height = 30
            .Width = 100

            .Name = "Slider" + ThisControl.ToString
            ' The slider is disabled, so the user cannot drag it; its value changes only through
            ' UpdateSlider.
            .IsEnabled = False
            wdwMain.RegisterName(.Name, slide)

            .TickFrequency = 8
            .TickPlacement = Primitives.TickPlacement.Both

            .Minimum = MinVal
            .Maximum = MaxVal

            AddHandler .ValueChanged, AddressOf wdwMain.SliderMove
        End With

        With ValueLbl
            .Foreground = Brushes.White
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Margin = New Thickness(HPos + 15, VPos + 70, 0, 0)
            .Width = 70
            .FontSize = 10
            .HorizontalContentAlignment = HorizontalAlignment.Center
            .Content = "0"
            .Name = "lblSlider" + ThisControl.ToString
            wdwMain.RegisterName(.Name, ValueLbl)
        End With

        grid.Children.Add(Caplbl)
        grid.Children.Add(slide)
        grid.Children.Add(ValueLbl)
    End Sub

    ''' <summary>
    ''' Adds one voice label to gridVoices. Its name depends only on VoiceId, so adding the same id
    ''' twice before WipeControls makes RegisterName throw.
    ''' </summary>
    Public Sub AddVoice(HPos As Integer, VPos As Integer, VoiceId As Integer)
        Dim grid As Grid = wdwMain.gridVoices
        Dim lbl As New Label
        Dim LED As New Shapes.Ellipse

        With LED
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Width = 12
            .Height = 12
            .Fill = Brushes.White
            .Margin = New Thickness(HPos, VPos + 7, 0, 0)
        End With

        With lbl
            ' The label starts with the window's "VoiceInactive" style resource.
            .Style = wdwMain.Resources("VoiceInactive")
            .HorizontalAlignment = HorizontalAlignment.Left
            .VerticalAlignment = VerticalAlignment.Top
            .Margin = New Thickness(HPos, VPos, 0, 0)
            .Width = 70
            .FontSize = 12
            .FontWeight = FontWeights.Bold
            .HorizontalContentAlignment = HorizontalAlignment.Left
            .Content = "Voice " + VoiceId.ToString
            .Name = "lblVoice" + VoiceId.ToString
            wdwMain.RegisterName(.Name, lbl)
        End With

        grid.Children.Add(lbl)
    End Sub

    ''' <summary>
    ''' Sets a slider from an incoming value without passing the change back through SliderMove,
    ''' then copies the resulting value into the paired "lbl" + name label.
    ''' </summary>
    Public Sub UpdateSlider(SliderName As String, Value As Integer)
        Dim slide As Slider = wdwMain.FindName(SliderName)
        Dim Valuelbl As Label = wdwMain.FindName("lbl" + slide.Name)
        ' Detaching the handler keeps this code-driven change from running SliderMove; the handler
        ' is reattached after the assignment.
        RemoveHandler slide.ValueChanged, AddressOf wdwMain.SliderMove
        slide.Value = Value
        ' The label reads slide.Value, not Value, so it shows the slider's value after WPF's range
        ' coercion. For example, 200 on a 0 to 127 slider shows 127.
        Valuelbl.Content = slide.Value
        AddHandler slide.ValueChanged, AddressOf wdwMain.SliderMove
    End Sub

    ''' <summary>
    ''' Setting IsChecked does not raise Click, so ButtonClick is not triggered here. When Value is
    ''' False, the group's value label is left as it was.
    ''' </summary>
    Public Sub UpdateButton(ButtonName As String, Value As Boolean)
        Dim btn As Primitives.ToggleButton = wdwMain.FindName(ButtonName)
        btn.IsChecked = Value
        If Value = True Then
            ' For "Button4_2", the part before the underscore is "Button4", so the label looked up
            ' is "lblButton4".
            Dim ButtonArr() As String = Split(btn.Name, "_")
            Dim BaseName As String = ButtonArr(0)
            Dim Valuelbl As Label = wdwMain.FindName("lbl" + BaseName)
            Valuelbl.Content = btn.Content
        End If
    End Sub

    ''' <summary>
    ''' Clears the keyboard canvas and draws one rectangle for each key from startKey to endKey. The
    ''' scale is the smaller of two limits: one from the width available for the key span, one from
    ''' a key height of 15 units.
    ''' </summary>
    Public Sub BuildKB(startKey As Integer, endKey As Integer, MaxSizeX As Integer, MaxSizeY As Integer)
        Dim MarginCounter As Integer = 0
        Dim ScaleFactor As Integer = 10

        wdwMain.cnvKeyboard.Children.Clear()

        ' The span is scaled by 0.6 and stored as a Long, which rounds it. The result is 0 only
        ' when startKey equals endKey; then the canvas is left empty, and the division below never
        ' divides by zero.
        Dim keyCount As Long = (endKey - startKey) * 0.6
        If keyCount = 0 Then Exit Sub

        ' For example, keys 36 to 96 give 60 × 0.6 = 36. With MaxSizeX 1000 that is Fix(1000/108)
        ' = 9, and with MaxSizeY 150 it is 10, so ScaleFactor is 9.
        Dim DesiredRes1 As Integer = CInt(Fix(MaxSizeX / (keyCount * 3)))
        Dim DesiredRes2 As Integer = CInt(Fix(MaxSizeY / 15))

        If DesiredRes1 < DesiredRes2 Then
            ScaleFactor = DesiredRes1
        Else
            ScaleFactor = DesiredRes2
        End If

        For keyNumber As Integer = startKey To endKey
            Dim oRec As New Rectangle

            With oRec
                Select Case (keyNumber Mod 12)
                    ' Keys whose number Mod 12 is in this list are drawn as wide white keys and
                    ' move the x position on; all other keys are narrow black keys that do not
                    ' move it.
                    Case 0, 2, 4, 5, 7, 9, 11
                        .Margin = New Thickness(MarginCounter, 0, 0, 0)
                        .Height = 15 * ScaleFactor
                        ' The extra pixel makes each white key's border overlap the next one,
                        ' which starts only 3 × ScaleFactor further along.
                        .Width = (3 * ScaleFactor) + 1
                        .Style = wdwMain.Resources("WhiteKeyUnpressed")
                        MarginCounter += 3 * (ScaleFactor)
                    Case Else
                        ' A black key starts one unit left of the next white key's edge. Being two
                        ' units wide, it is centred on the boundary between two white keys.
                        .Margin = New Thickness(MarginCounter - (1 * ScaleFactor), 0, 0, 0)
                        .Height = 9 * ScaleFactor
                        .Width = 2 * ScaleFactor
                        .Style = wdwMain.Resources("BlackKeyUnpressed")
                        ' A raised Z-index keeps black keys drawn on top of the white keys added
                        ' after them.
                        Panel.SetZIndex(oRec, 1)
                End Select

                .Stroke = Brushes.Black
                .StrokeThickness = 1
                ' The key number is kept in Tag; ResizeKBtoNewSize reads it to tell white keys
                ' from black.
                .Tag = keyNumber
                .HorizontalAlignment = HorizontalAlignment.Left
                .VerticalAlignment = VerticalAlignment.Top

                AddHandler .MouseDown, AddressOf wdwMain.Keyboard_Down
                AddHandler .MouseUp, AddressOf wdwMain.Keyboard_Up
                ' Moving the pointer onto a key calls the same routine as pressing the mouse on
                ' it.
                AddHandler .MouseEnter, AddressOf wdwMain.Keyboard_Down
                AddHandler .MouseLeave, AddressOf wdwMain.Keyboard_Leave

            End With

            wdwMain.cnvKeyboard.Children.Add(oRec)
        Next
    End Sub

    ''' <summary>
    ''' Reapplies BuildKB's layout with a new scale. Positions build up in the order the canvas
    ''' lists its rectangles, so that order must still match the key order in which BuildKB added
    ''' them.
    ''' </summary>
    Public Sub ResizeKBtoNewSize(NewSize As Integer)
        Dim MarginCounter As Integer = 0

        For Each oRec As Rectangle In wdwMain.cnvKeyboard.Children.OfType(Of Rectangle)()
            With oRec
                ' Tag holds an Integer key number, and this Mod on it runs late-bound.
                Select Case (.Tag Mod 12)
                    Case 0, 2, 4, 5, 7, 9, 11
                        .Margin = New Thickness(MarginCounter, 0, 0, 0)
                        .Height = 15 * NewSize
                        .Width = (3 * NewSize) + 1
                        MarginCounter += 3 * (NewSize)
                    Case Else
                        .Margin = New Thickness(MarginCounter - (1 * NewSize), 0, 0, 0)
                        .Height = 9 * NewSize
                        .Width = 2 * NewSize
                End Select
            End With
        Next
    End Sub

    ''' <summary>
    ''' Reads fixed positions up to index 13, so the reply must hold at least 14 bytes, or the
    ''' indexing throws.
    ''' </summary>
    Public Sub RcvVersionCPU1(SysexData As Byte())
        With wdwMain

            ' Two 7-bit bytes form the serial number. For example, bytes 3 and 5 give 3 × 128 + 5
            ' = 389, which is shown as "0389".
            Dim SN As Integer = SysexData(11) * 128 + SysexData(12)
            Dim SNStr As String = SN.ToString("0000")
            ' A value of 1 in byte 13 appends "A" to the serial text.
            If SysexData(13) = 1 Then SNStr = SNStr + "A"

            .lblGeneralSN1.Content = SNStr
            ' Byte 6 is turned into text by GetHardwareName; bytes 7 to 10 form two dotted version
            ' pairs, such as "1.4".
            .lblGeneralHW1.Content = GetHardwareName(SysexData(6))
            .lblGeneralBL1.Content = SysexData(7).ToString + "." + SysexData(8).ToString
            .lblGeneralFW1.Content = SysexData(9).ToString + "." + SysexData(10).ToString

        End With
    End Sub

    ''' <summary>
    ''' Same byte layout as RcvVersionCPU1, but used only when the reply is exactly 15 bytes long.
    ''' That case also makes the second CPU's captions and fields visible.
    ''' </summary>
    Public Sub RcvVersionCPU2(SysexData As Byte())
        With wdwMain

            If SysexData.Length = 15 Then
                .lblCPU2.Visibility = Visibility.Visible
                .lblCPU2_1.Visibility = Visibility.Visible
                .lblCPU2_2.Visibility = Visibility.Visible
                .lblCPU2_3.Visibility = Visibility.Visible
                .lblCPU2_4.Visibility = Visibility.Visible
                .lblGeneralHW2.Visibility = Visibility.Visible
                .lblGeneralSN2.Visibility = Visibility.Visible
                .lblGeneralBL2.Visibility = Visibility.Visible
                .lblGeneralFW2.Visibility = Visibility.Visible

                Dim SN As Integer = SysexData(11) * 128 + SysexData(12)
                Dim SNStr As String = SN.ToString("0000")
                If SysexData(13) = 1 Then SNStr = SNStr + "A"
                .lblGeneralSN2.Content = SNStr
                .lblGeneralHW2.Content = GetHardwareName(SysexData(6))
                .lblGeneralBL2.Content = SysexData(7).ToString + "." + SysexData(8).ToString
                .lblGeneralFW2.Content = SysexData(9).ToString + "." + SysexData(10).ToString
            Else
                .lblGeneralHW2.Content = ""
                .lblGeneralSN2.Content = ""
                .lblGeneralBL2.Content = ""
                .lblGeneralFW2.Content = ""
            End If

        End With
    End Sub

    ''' <summary>
    ''' Maps the two known hardware codes to names; any other code becomes "Unknown (n)", for
    ''' example 7 gives "Unknown (7)".
    ''' </summary>
    Protected Function GetHardwareName(HWType As Byte) As String
        Dim StrHWVer As String = ""
        Select Case HWType
            Case 1
                StrHWVer = "MIDIcore V1"
            Case 2
                StrHWVer = "MIDIcore V1 (2)"
            Case Else
                StrHWVer = "Unknown (" + HWType.ToString + ")"
        End Select
        Return StrHWVer
    End Function
End Class
