Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Controls
Public Class TimeOfDayBox
    Implements INotifyPropertyChanged

    Public Shared ReadOnly CheckBoxBrushProperty As DependencyProperty =
        DependencyProperty.Register("CheckBoxBrush", GetType(Brush), GetType(TimeOfDayBox),
            New PropertyMetadata(New SolidColorBrush(Colors.LightBlue)))

#Region "INotifyPropertyChanged members"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Check Box Value"
    Public Property HasValue As Boolean
        Get
            Return Me._HasValue
        End Get
        Set(value As Boolean)
            SetHasValue(value, True)
        End Set
    End Property
    Dim _HasValue As Boolean

    Private Sub SetHasValue(value As Boolean, updateTimeOfDay As Boolean)
        If Me._HasValue <> value Then

            ' Set the value
            Me._HasValue = value

            ' The fields show "00" while HasValue is false and their stored numbers once it is
            ' true, so all three are reformatted on every change.
            FormatHours()
            FormatMinutes()
            FormatSeconds()

            ' ApplyTimeOfDay passes False so that changing the check box to match TimeOfDay does
            ' not write TimeOfDay back.
            If (updateTimeOfDay) Then
                SetTimeOfDay()
            End If

            ' Raise the property changed event
            Me.RaisePropertyChanged("HasValue")
        End If
    End Sub

    Public Property CheckBoxBrush As Brush
        Get
            Return DirectCast(GetValue(CheckBoxBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(CheckBoxBrushProperty, value)
        End Set
    End Property
#End Region

#Region "Hours Field"
    Private Function SetHours(iHours As Integer, updateTimeOfDay As Boolean) As Boolean
        ' Returns False when unchanged, so callers skip reformatting and SetTimeOfDay is not
        ' called.
        If (Me.iHours = iHours) Then Return False

        ' Set the value
        Me.iHours = iHours

        If (updateTimeOfDay) Then SetTimeOfDay()

        Return True
    End Function

    Public Property Hours As String
        Get
            Return Me._Hours
        End Get
        Set(value As String)

            ' Extract only the numbers from the text box
            value = ExtractNumber(value)

            ' Change 0 to empty string in 12 hour clock
            If (Me.Use12HourClock) AndAlso (value = "0") Then value = ""

            ' A value of "" is allowed, and should be interpreted as having no value
            If (value = "") Then
                Me._Hours = value
                ' The box stays empty but the hour becomes NullHours, so in 12-hour mode an empty
                ' box, or a typed 0, counts as 12 and gives 0:00 with AM or 12:00 with PM.
                ' HasValue is left as it was.
                Me.SetHours(Me.NullHours, True)

            Else
                ' Ensure the value is a valid number
                Dim iValue As Integer
                If (Integer.TryParse(value, iValue)) Then
                    If (iValue >= Me.MinHours AndAlso iValue <= Me.MaxHours) Then
                        ' Typing a valid hour turns the check box on.
                        Me.HasValue = True
                        Me._Hours = value
                        Me.SetHours(iValue, True)
                    End If
                End If
            End If

            ' Raised even when the input is rejected, as not a number or outside MinHours to
            ' MaxHours, leaving _Hours at the last accepted text for the binding to show.
            Me.RaisePropertyChanged("Hours")
        End Set
    End Property
    Dim _Hours As String = "00"

#Region "Hours keyboard control"
    Private Sub OnHoursKeyDown(sender As Object, e As KeyEventArgs)
        ' Exceptions from the handler are shown in a message box instead of leaving the event.
        Try
            HoursKeyDown(e)
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnHoursKeyDown: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub HoursKeyDown(e As KeyEventArgs)
        ' Down and PageDown increase the value and Up and PageUp decrease it.
        If (e.Key = Key.Down) Then
            Me.AddHours(1)

        ElseIf (e.Key = Key.PageDown) Then
            Me.AddHours(6)

        ElseIf (e.Key = Key.Up) Then
            Me.AddHours(-1)

        ElseIf (e.Key = Key.PageUp) Then
            Me.AddHours(-6)

        End If
    End Sub
#End Region

#Region "Hours mouse control"
    Private Sub OnHoursScroll(sender As Object, e As MouseWheelEventArgs)
        Try
            HoursScroll(e)
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnHoursScroll: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub HoursScroll(e As MouseWheelEventArgs)
        ' A positive Delta, the wheel turned up, decreases the value, the same direction as the Up
        ' key.
        If (e.Delta > 0) Then
            Me.AddHours(-1)
        ElseIf (e.Delta < 0) Then
            Me.AddHours(1)
        End If
    End Sub

    Private Sub AddHours(iDelta As Integer)
        ' Mark that we are entering an hours value
        Me.HasValue = True

        ' Scroll the hours value
        Dim iNewHours As Integer = Me.iHours + iDelta

        If (Me.Use12HourClock) Then
            If (iDelta > 0) Then
                ' In 12-hour mode the AM/PM setting flips when the hour reaches 12 from below, and
                ' 12 then wraps to 1 without a flip: 11 +1 gives 12 with the other setting, 12 +1
                ' gives 1 with the same one, and 8 AM +6 gives 2 PM.
                If (iNewHours >= 12) AndAlso (Me.iHours < 12) Then
                    Me.ChangeMeridiemSetting()
                End If
                If (iNewHours > 12) Then iNewHours -= 12
            End If

            If (iDelta < 0) Then
                ' Going back, the setting flips when leaving 12 or dropping below 0; 1 -1 gives 0,
                ' which becomes 12 without a flip. 3 PM -6 gives 9 AM, and 12 PM -6 gives 6 AM.
                If (iNewHours < 0) OrElse (Me.iHours = 12) Then
                    Me.ChangeMeridiemSetting()
                End If
                If (iNewHours < 1) Then iNewHours += 12
            End If
        Else
            ' One correction is enough because a step is at most 6 hours: 22 +6 gives 28, then 4.
            If (iNewHours < 0) Then iNewHours += 24
            If (iNewHours > 23) Then iNewHours -= 24
        End If

        ' The flip above already ran SetTimeOfDay with the old hour, so TimeOfDay can pass through
        ' an intermediate value first: from 11 AM it briefly becomes 23:00 before this sets 12:00.
        If (Me.SetHours(iNewHours, True)) Then FormatHours()
    End Sub

    Private Sub ChangeMeridiemSetting()
        ' Any value other than "AM", Nothing included, becomes "AM".
        If (Me.MeridiemSetting = "AM") Then
            Me.MeridiemSetting = "PM"
        Else
            Me.MeridiemSetting = "AM"
        End If
    End Sub
#End Region

#Region "Hours focus control"
    ''' <summary>
    ''' Correctly format the hours number when the hours box loses focus
    ''' </summary>
    Private Sub OnLostHoursFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            FormatHours()
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnLostHoursFocus: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Correctly format this.Hours
    ''' </summary>
    Private Sub FormatHours()
        If (Me.HasValue) Then
            ' If it is a one digit number, put a 0 in front of it
            If (Me.iHours < 10) Then
                ' Pads to two digits, so 7 shows as "07".
                Me._Hours = "0" & Me.iHours.ToString()
            Else
                Me._Hours = Me.iHours.ToString()
            End If
        Else
            Me._Hours = "00"
        End If

        Me.RaisePropertyChanged("Hours")
    End Sub
#End Region

    Dim iHours As Integer
#End Region

#Region "Minutes Field"
    Private Function SetMinutes(iMinutes As Integer, updateTimeOfDay As Boolean) As Boolean
        If (Me.iMinutes = iMinutes) Then Return False

        ' Set the value
        Me.iMinutes = iMinutes

        If (updateTimeOfDay) Then SetTimeOfDay()

        Return True
    End Function

    Public Property Minutes As String
        Get
            Return Me._Minutes
        End Get
        Set(value As String)

            ' Extract only the numbers from the text box
            value = ExtractNumber(value)

            ' A value of "" is allowed, and should be interpreted as 00 minute
            If (value = "") Then
                Me._Minutes = value
                ' Empty text stands for 0 minutes but stays empty in the box until it loses focus.
                Me.SetMinutes(0, True)

            Else
                ' Ensure the value is a valid number
                Dim iValue As Integer
                If (Integer.TryParse(value, iValue)) Then
                    If (iValue >= 0 AndAlso iValue <= 59) Then
                        Me.HasValue = True
                        Me._Minutes = value
                        Me.SetMinutes(iValue, True)
                    End If
                End If
            End If

            Me.RaisePropertyChanged("Minutes")
        End Set
    End Property
    Dim _Minutes As String = "00"

#Region "Minutes keyboard control"
    Private Sub OnMinutesKeyDown(sender As Object, e As KeyEventArgs)
        Try
            MinutesKeyDown(e)
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnMinutesKeyDown: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Add or subtract minutes to this.Minutes from the keyboard
    ''' </summary>
    Private Sub MinutesKeyDown(e As KeyEventArgs)
        If (e.Key = Key.Down) Then
            Me.AddMinutes(1)

        ElseIf (e.Key = Key.PageDown) Then
            Me.AddMinutes(10)

        ElseIf (e.Key = Key.Up) Then
            Me.AddMinutes(-1)

        ElseIf (e.Key = Key.PageUp) Then
            Me.AddMinutes(-10)

        End If
    End Sub
#End Region

#Region "Minutes mouse control"
    Private Sub OnMinutesScroll(sender As Object, e As MouseWheelEventArgs)
        Try
            MinutesScroll(e)
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnMinutesScroll: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Add or subtract minutes to this.Minutes from the mouse wheel
    ''' </summary>
    Private Sub MinutesScroll(e As MouseWheelEventArgs)
        If (e.Delta > 0) Then
            Me.AddMinutes(-1)
        ElseIf (e.Delta < 0) Then
            Me.AddMinutes(1)
        End If
    End Sub

    Private Sub AddMinutes(iDelta As Integer)
        ' Mark that we are entering a minutes value
        Me.HasValue = True

        ' Scroll the minutes value
        Dim iNewMinutes As Integer = Me.iMinutes + iDelta
        ' A step is at most 10 minutes, so one correction wraps: 55 +10 gives 65, then 5.
        If (iNewMinutes < 0) Then iNewMinutes += 60
        If (iNewMinutes > 59) Then iNewMinutes -= 60

        If (Me.SetMinutes(iNewMinutes, True)) Then Me.FormatMinutes()
    End Sub
#End Region

#Region "Minutes focus control"
    ''' <summary>
    ''' Correctly format the Minutes number when the Minutes box loses focus
    ''' </summary>
    Private Sub OnLostMinutesFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            FormatMinutes()
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnLostMinutesFocus: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Correctly format this.Minutes
    ''' </summary>
    Private Sub FormatMinutes()
        If (Me.HasValue) Then
            ' If it is a one digit number, put a 0 in front of it
            If (Me.iMinutes < 10) Then
                Me._Minutes = "0" & Me.iMinutes.ToString()
            Else
                Me._Minutes = Me.iMinutes.ToString()
            End If
        Else
            Me._Minutes = "00"
        End If

        Me.RaisePropertyChanged("Minutes")
    End Sub
#End Region

    Private Property iMinutes As Integer
#End Region

#Region "Seconds Field"
    Private Function SetSeconds(iSeconds As Integer, updateTimeOfDay As Boolean) As Boolean
        If (Me.iSeconds = iSeconds) Then Return False

        ' Set the value
        Me.iSeconds = iSeconds

        If (updateTimeOfDay) Then SetTimeOfDay()

        Return True
    End Function

    Private Property iSeconds As Integer

    Public Property Seconds As String
        Get
            Return Me._Seconds
        End Get
        Set(value As String)

            ' Extract only the numbers from the text box
            value = ExtractNumber(value)

            ' A value of "" is allowed, and should be interpreted as 00 Seconds
            If (value = "") Then
                Me._Seconds = value
                Me.SetSeconds(0, True)

            Else
                ' Ensure the value is a valid number
                Dim iValue As Integer
                If (Integer.TryParse(value, iValue)) Then
                    If (iValue >= 0 AndAlso iValue <= 59) Then
                        Me.HasValue = True
                        Me._Seconds = value
                        Me.SetSeconds(iValue, True)
                    End If
                End If
            End If

            Me.RaisePropertyChanged("Seconds")
        End Set
    End Property
    Dim _Seconds As String = "00"

#Region "Seconds keyboard control"
    Private Sub OnSecondsKeyDown(sender As Object, e As KeyEventArgs)
        Try
            SecondsKeyDown(e)
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnSecondsKeyDown: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Add or subtract seconds to this.Seconds from the keyboard
    ''' </summary>
    Private Sub SecondsKeyDown(e As KeyEventArgs)
        If (e.Key = Key.Down) Then
            Me.AddSeconds(1)

        ElseIf (e.Key = Key.PageDown) Then
            Me.AddSeconds(10)

        ElseIf (e.Key = Key.Up) Then
            Me.AddSeconds(-1)

        ElseIf (e.Key = Key.PageUp) Then
            Me.AddSeconds(-10)

        End If
    End Sub
#End Region

#Region "Seconds mouse control"
    Private Sub OnSecondsScroll(sender As Object, e As MouseWheelEventArgs)
        Try
            SecondsScroll(e)
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnSecondsScroll: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Add or subtract seconds to this.Seconds from the mouse wheel
    ''' </summary>
    Private Sub SecondsScroll(e As MouseWheelEventArgs)
        If (e.Delta > 0) Then
            Me.AddSeconds(-1)
        ElseIf (e.Delta < 0) Then
            Me.AddSeconds(1)
        End If
    End Sub

    Private Sub AddSeconds(iDelta As Integer)
        ' Mark that we are entering a seconds value
        Me.HasValue = True

        ' Scroll the seconds value
        Dim iNewSeconds As Integer = Me.iSeconds + iDelta
        ' Same wrap as minutes: 3 -10 gives -7, then 53.
        If (iNewSeconds < 0) Then iNewSeconds += 60
        If (iNewSeconds > 59) Then iNewSeconds -= 60

        If (Me.SetSeconds(iNewSeconds, True)) Then Me.FormatSeconds()
    End Sub
#End Region

#Region "Seconds focus control"
    ''' <summary>
    ''' Correctly format the Seconds number when the Seconds box loses focus
    ''' </summary>
    Private Sub OnLostSecondsFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            FormatSeconds()
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnLostSecondsFocus: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Correctly format this.Seconds
    ''' </summary>
    Private Sub FormatSeconds()
        If (Me.HasValue) Then
            ' If it is a one digit number, put a 0 in front of it
            If (Me.iSeconds < 10) Then
                Me._Seconds = "0" & Me.iSeconds.ToString()
            Else
                Me._Seconds = Me.iSeconds.ToString()
            End If
        Else
            Me._Seconds = "00"
        End If

        Me.RaisePropertyChanged("Seconds")
    End Sub
#End Region
#End Region

#Region "CanEditSeconds Property"
    Public Property CanEditSeconds As Boolean
        Get
            Return CBool(Me.GetValue(CanEditSecondsProperty))
        End Get
        Set(value As Boolean)
            Me.SetValue(CanEditSecondsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CanEditSecondsProperty As DependencyProperty =
        DependencyProperty.Register("CanEditSeconds", GetType(Boolean), GetType(TimeOfDayBox),
            New FrameworkPropertyMetadata(AddressOf OnCanEditSecondsChanged))

    Private Shared Sub OnCanEditSecondsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' SecondsVisibility is computed from CanEditSeconds, so its binding is told to re-read it
        ' here.
        DirectCast(d, TimeOfDayBox).RaisePropertyChanged("SecondsVisibility")
    End Sub

    Public ReadOnly Property SecondsVisibility As Visibility
        Get
            If Me.CanEditSeconds Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
#End Region

#Region "Use12HourClock property"
    Public Property Use12HourClock As Boolean
        Get
            Return CBool(Me.GetValue(Use12HourClockProperty))
        End Get
        Set(value As Boolean)
            Me.SetValue(Use12HourClockProperty, value)
        End Set
    End Property

    Public Shared ReadOnly Use12HourClockProperty As DependencyProperty =
        DependencyProperty.Register("Use12HourClock", GetType(Boolean), GetType(TimeOfDayBox),
            New FrameworkPropertyMetadata(AddressOf OnUse12HourClockChanged))

    Private Shared Sub OnUse12HourClockChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctrl = DirectCast(d, TimeOfDayBox)
        ' These are computed properties, not dependency properties, so their bindings need these
        ' notifications to re-read them.
        ctrl.RaisePropertyChanged("MeridiemSettingVisibility")
        ctrl.RaisePropertyChanged("MaxHours")
        ctrl.RaisePropertyChanged("MinHours")
        ' The fields hold hours in the old clock format, so TimeOfDay is applied again.
        ctrl.currentTimeOfDay = Nothing
        ctrl.ApplyTimeOfDay()
    End Sub

    Public ReadOnly Property MeridiemSettingVisibility As Visibility
        Get
            If Me.Use12HourClock Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' 1-12 in 12-hour mode, 0-23 otherwise; the Hours setter rejects typed values outside this
    ''' range.
    ''' </summary>
    Public ReadOnly Property MaxHours As Integer
        Get
            If (Me.Use12HourClock) Then
                Return 12
            Else
                Return 23
            End If
        End Get
    End Property

    Public ReadOnly Property MinHours As Integer
        Get
            If (Me.Use12HourClock) Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 or 12 depending on the value of Use12HourClock
    ''' </summary>
    Public ReadOnly Property NullHours As Integer
        Get
            ' Hour stored when the hours box is empty.
            If (Me.Use12HourClock) Then
                Return 12
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

#Region "MeridiemSetting Field"
    Private Sub SetMeridiemSetting(value As String, updateTimeOfDay As Boolean)

        ' Ensure the value wasn't already set
        If (Me._MeridiemSetting = value) Then Return

        ' Set the value
        Me._MeridiemSetting = value

        If (updateTimeOfDay) Then SetTimeOfDay()

        ' Raise the property changed event
        Me.RaisePropertyChanged("MeridiemSetting")
    End Sub

    Public Property MeridiemSetting As String
        Get
            Return Me._MeridiemSetting
        End Get
        Set(value As String)
            SetMeridiemSetting(value, True)
        End Set
    End Property
    Dim _MeridiemSetting As String = "AM"
#End Region

#Region "TimeOfDay Property/Fields"
    ''' <summary>
    ''' Set the current user input into this.TimeOfDay
    ''' </summary>
    Private Sub SetTimeOfDay()
        ' Unchecked means no time: TimeOfDay becomes Nothing whatever the fields hold.
        If (Me.HasValue) Then
            Dim hourValue As Integer
            If (Me.Use12HourClock) Then
                ' Set hours from 0-11, AM or PM determined by MeridiemSetting
                If (Me.iHours = 12) Then
                    ' Converts the 12-hour display to 0-23: 12 counts as 0 and PM adds 12, so 12
                    ' AM gives 0, 12 PM gives 12 and 7 PM gives 19.
                    hourValue = 0
                Else
                    hourValue = Me.iHours
                End If
                ' Only the exact string "PM" adds the offset; any other setting counts as AM.
                If (Me.MeridiemSetting = "PM") Then
                    hourValue += 12 ' Add 12 hour offset for PM
                End If
            Else
                hourValue = Me.iHours
            End If
            ' Seconds come from the stored value even while the seconds box is collapsed.
            Me.currentTimeOfDay = New TimeSpan(hourValue, Me.iMinutes, Me.iSeconds)
        Else
            Me.currentTimeOfDay = Nothing
        End If

        ' Check if the TimeOfDay property needs to be updated
        If ((Me.TimeOfDay.HasValue <> Me.currentTimeOfDay.HasValue) OrElse
            (Me.TimeOfDay.HasValue AndAlso Me.TimeOfDay.Value <> Me.currentTimeOfDay.Value)) Then
            ' currentTimeOfDay is assigned before TimeOfDay, so the OnTimeOfDayChanged callback
            ' this raises finds the two equal in ApplyTimeOfDay and returns without rewriting the
            ' fields being edited.
            Me.TimeOfDay = Me.currentTimeOfDay
        End If
    End Sub

    ''' <summary>
    ''' Holds the value of this.TimeOfDay before the user changed the value.
    ''' We must keep this field updated outside of the TimeOfDay property setter so that
    ''' we can detect whether the current value has been set previously, or if the
    ''' user is manually changing the value outside of calls to SetTimeOfDay().
    ''' </summary>
    Dim currentTimeOfDay As TimeSpan?

    Public Property TimeOfDay As TimeSpan?
        Get
            Return DirectCast(Me.GetValue(TimeOfDayProperty), TimeSpan?)
        End Get
        Set(value As TimeSpan?)
            Me.SetValue(TimeOfDayProperty, value)
        End Set
    End Property
    Public Shared ReadOnly TimeOfDayProperty As DependencyProperty =
        DependencyProperty.Register("TimeOfDay", GetType(TimeSpan?), GetType(TimeOfDayBox),
            New FrameworkPropertyMetadata(AddressOf OnTimeOfDayChanged))

    Private Shared Sub OnTimeOfDayChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' ApplyTimeOfDay returns when TimeOfDay matches currentTimeOfDay, so only values set from
        ' outside, by a binding or by code, redraw the fields; values coming from SetTimeOfDay
        ' pass straight through.
        DirectCast(d, TimeOfDayBox).ApplyTimeOfDay()
    End Sub

    ''' <summary>
    ''' Change the displayed value to this.TimeOfDay
    ''' </summary>
    Private Sub ApplyTimeOfDay()

        ' Check if TimeOfDay has already been set (or is currently being processed)
        If (Me.TimeOfDay.HasValue = Me.currentTimeOfDay.HasValue) AndAlso
           ((Not Me.TimeOfDay.HasValue) OrElse (Me.TimeOfDay = Me.currentTimeOfDay)) Then Return

        ' Set the new display value
        Me.currentTimeOfDay = Me.TimeOfDay

        ' Change the check box state to reflect the new value
        Me.SetHasValue(Me.TimeOfDay.HasValue, False)

        If (Me.TimeOfDay.HasValue) Then
            Dim hourValue As Integer

            If (Me.Use12HourClock) Then
                hourValue = Me.TimeOfDay.Value.Hours
                ' Hours 12 through 23 are PM, and 0 through 11 are AM.
                If (hourValue > 11) Then
                    SetMeridiemSetting("PM", False)
                Else
                    SetMeridiemSetting("AM", False)
                End If

                ' Maps 0-23 back to the 12-hour display: 15 becomes 3 PM, 12 stays 12 PM, and the
                ' next line turns 0 into 12 AM.
                If (hourValue > 12) Then hourValue -= 12
                If (Me.TimeOfDay.Value.Hours = 0) Then hourValue = 12
            Else
                hourValue = Me.TimeOfDay.Value.Hours
            End If

            ' False keeps these setters from calling SetTimeOfDay, so TimeOfDay is not written
            ' back while it is being applied; a field is reformatted only when its number actually
            ' changed.
            If (Me.SetHours(hourValue, False)) Then FormatHours()
            If (Me.SetMinutes(Me.TimeOfDay.Value.Minutes, False)) Then FormatMinutes()
            If (Me.SetSeconds(Me.TimeOfDay.Value.Seconds, False)) Then FormatSeconds()

        Else
            ' HasValue is already false here, so the SetTimeOfDay this setter triggers yields
            ' Nothing and leaves TimeOfDay unchanged.
            Me.MeridiemSetting = "AM"
            ' With no value the boxes show "00" whatever these stored numbers are; the numbers
            ' appear again once HasValue turns true.
            If (Me.SetHours(Me.MinHours, False)) Then FormatHours()
            If (Me.SetMinutes(0, False)) Then FormatMinutes()
            If (Me.SetSeconds(0, False)) Then FormatSeconds()
        End If
    End Sub
#End Region

#Region "Text validation"

    ''' <summary>
    ''' Return the given string with only the numbers inside it
    ''' </summary>
    Private Function ExtractNumber(number As String) As String
        If (number Is Nothing) OrElse (number = "") Then Return ""

        Dim lNumber As New List(Of Char)

        For Each letter In number
            ' Char.IsNumber also accepts non-ASCII numeric characters such as fractions; when
            ' TryParse then fails, the input is rejected like any other invalid text.
            If (Char.IsNumber(letter)) Then lNumber.Add(letter)
        Next

        Return New String(lNumber.ToArray())
    End Function

#Region "Select box text when clicked"
    ''' <summary>
    ''' Event handler that selects the entire text in the given text box
    ''' </summary>
    Private Sub OnFocus(sender As Object, e As RoutedEventArgs)
        Try
            ' Selecting all the text lets a new two-digit entry replace the old one within
            ' MaxLength 2.
            DirectCast(sender, TextBox).SelectAll()
        Catch ex As Exception
            MessageBox.Show("Exception in TimeOfDayBox.OnFocus: " & ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

#End Region
End Class
End Namespace
