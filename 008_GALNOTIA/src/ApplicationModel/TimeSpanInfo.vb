' Holds a signed calendar offset in years, months, days, hours and minutes that can be edited as
' text and applied to a date. Each unit has a string property for input, which parses into a
' serialized nullable integer, and a signed read-only view that applies IsNegative. Only the
' integers are serialized, so OnDeserialized rebuilds the strings from them. AddTimeSpan adds the
' signed units to a start date, from years down to minutes.
Imports System.Data
Imports System.Runtime.Serialization

#Region " TimeSpanInfo "

Namespace ApplicationModel
<DataContract()> _
Public Class TimeSpanInfo
    Inherits DataObject

#Region " Properties "
    ''' <summary>
    ''' Each unit keeps both the text last entered and its parsed value; the text is the editable
    ''' form, and the nullable integer is what serialization keeps.
    ''' </summary>
    Private _YearsString As String
    Private _Years As Integer?
    Private _MonthsString As String
    Private _Months As Integer?
    Private _DaysString As String
    Private _Days As Integer?
    Private _HoursString As String
    Private _Hours As Integer?
    Private _MinutesString As String
    Private _Minutes As Integer?
    ''' <summary>
    ''' One sign is shared by all units: when True, every Signed property negates its unit, so Days
    ''' of -2 with IsNegative True gives +2.
    ''' </summary>
    Private _IsNegative As Boolean

    ''' <summary>
    ''' The string properties are ignored by serialization, so they are rebuilt from the restored
    ''' integers; a unit without a value keeps its string as Nothing.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        If Me.Years.HasValue Then Me.YearsString = Me.Years.Value.ToString
        If Me.Months.HasValue Then Me.MonthsString = Me.Months.Value.ToString
        If Me.Days.HasValue Then Me.DaysString = Me.Days.Value.ToString
        If Me.Hours.HasValue Then Me.HoursString = Me.Hours.Value.ToString
        If Me.Minutes.HasValue Then Me.MinutesString = Me.Minutes.Value.ToString
    End Sub

    <IgnoreDataMember()> _
    Public Property YearsString() As String
        Get
            Return Me._YearsString
        End Get
        Set(ByVal value As String)
            ' Empty text or Nothing clears Years; otherwise the text must parse as an Integer
            ' under the current culture, so " 12" gives 12. Anything else throws DataException
            ' before the stored text is changed.
            If value = "" Then
                Me.Years = Nothing
            Else
                Dim i As Integer
                If Integer.TryParse(value, i) Then Me.Years = i _
                Else Throw New DataException("Please enter a valid integer value.")
            End If
            ' The text is kept as typed, so "007" stays "007" while Years holds 7; the Years
            ' setter has already raised its own notification.
            Me._YearsString = value
            Me.RaisePropertyChanged("YearsString")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> _
    Public Property Years() As Integer?
        Get
            Return Me._Years
        End Get
        Set(ByVal value As Integer?)
            ' Setting Years directly does not update YearsString, so the two can differ until a
            ' string is assigned or OnDeserialized rebuilds it.
            Me._Years = value
            Me.RaisePropertyChanged("Years")
        End Set
    End Property
    Public ReadOnly Property SignedYears As Integer
        Get
            ' A missing unit counts as 0; otherwise the sign comes from IsNegative, so Years 3
            ' with IsNegative True gives -3.
            If Not Me.Years.HasValue Then Return 0
            If Me.IsNegative Then Return Me.Years.Value * -1 _
            Else Return Me.Years.Value
        End Get
    End Property

    <IgnoreDataMember()> _
    Public Property MonthsString() As String
        Get
            Return Me._MonthsString
        End Get
        Set(ByVal value As String)
            ' Same parsing rules as YearsString, applied to Months.
            If value = "" Then
                Me.Months = Nothing
            Else
                Dim i As Integer
                If Integer.TryParse(value, i) Then Me.Months = i _
                Else Throw New DataException("Please enter a valid integer value.")
            End If
            Me._MonthsString = value
            Me.RaisePropertyChanged("MonthsString")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> _
    Public Property Months() As Integer?
        Get
            Return Me._Months
        End Get
        Set(ByVal value As Integer?)
            Me._Months = value
            Me.RaisePropertyChanged("Months")
        End Set
    End Property
    Public ReadOnly Property SignedMonths As Integer
        Get
            If Not Me.Months.HasValue Then Return 0
            If Me.IsNegative Then Return Me.Months.Value * -1 _
            Else Return Me.Months.Value
        End Get
    End Property

    <IgnoreDataMember()> _
    Public Property DaysString() As String
        Get
            Return Me._DaysString
        End Get
        Set(ByVal value As String)
            ' Same parsing rules as YearsString, applied to Days.
            If value = "" Then
                Me.Days = Nothing
            Else
                Dim i As Integer
                If Integer.TryParse(value, i) Then Me.Days = i _
                Else Throw New DataException("Please enter a valid integer value.")
            End If
            Me._DaysString = value
            Me.RaisePropertyChanged("DaysString")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> _
    Public Property Days() As Integer?
        Get
            Return Me._Days
        End Get
        Set(ByVal value As Integer?)
            Me._Days = value
            Me.RaisePropertyChanged("Days")
        End Set
    End Property
    Public ReadOnly Property SignedDays As Integer
        Get
            If Not Me.Days.HasValue Then Return 0
            If Me.IsNegative Then Return Me.Days.Value * -1 _
            Else Return Me.Days.Value
        End Get
    End Property

    <IgnoreDataMember()> _
    Public Property HoursString() As String
        Get
            Return Me._HoursString
        End Get
        Set(ByVal value As String)
            ' Same parsing rules as YearsString, applied to Hours.
            If value = "" Then
                Me.Hours = Nothing
            Else
                Dim i As Integer
                If Integer.TryParse(value, i) Then Me.Hours = i _
                Else Throw New DataException("Please enter a valid integer value.")
            End If
            Me._HoursString = value
            Me.RaisePropertyChanged("HoursString")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> _
    Public Property Hours() As Integer?
        Get
            Return Me._Hours
        End Get
        Set(ByVal value As Integer?)
            Me._Hours = value
            Me.RaisePropertyChanged("Hours")
        End Set
    End Property
    Public ReadOnly Property SignedHours As Integer
        Get
            If Not Me.Hours.HasValue Then Return 0
            If Me.IsNegative Then Return Me.Hours.Value * -1 _
            Else Return Me.Hours.Value
        End Get
    End Property

    <IgnoreDataMember()> _
    Public Property MinutesString() As String
        Get
            Return Me._MinutesString
        End Get
        Set(ByVal value As String)
            ' Same parsing rules as YearsString, applied to Minutes.
            If value = "" Then
                Me.Minutes = Nothing
            Else
                Dim i As Integer
                If Integer.TryParse(value, i) Then Me.Minutes = i _
                Else Throw New DataException("Please enter a valid integer value.")
            End If
            Me._MinutesString = value
            Me.RaisePropertyChanged("MinutesString")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> _
    Public Property Minutes() As Integer?
        Get
            Return Me._Minutes
        End Get
        Set(ByVal value As Integer?)
            Me._Minutes = value
            Me.RaisePropertyChanged("Minutes")
        End Set
    End Property
    Public ReadOnly Property SignedMinutes As Integer
        Get
            If Not Me.Minutes.HasValue Then Return 0
            If Me.IsNegative Then Return Me.Minutes.Value * -1 _
            Else Return Me.Minutes.Value
        End Get
    End Property

    <DataMember(EmitDefaultValue:=False)> _
    Public Property IsNegative() As Boolean
        Get
            Return Me._IsNegative
        End Get
        Set(ByVal value As Boolean)
            Me._IsNegative = value
            Me.RaisePropertyChanged("IsNegative")
        End Set
    End Property
    ''' <summary>
    ''' Only the integer values count: a unit set to 0 makes the span non-empty, while IsNegative
    ''' alone does not.
    ''' </summary>
    <IgnoreDataMember()> _
    Public ReadOnly Property IsEmpty As Boolean
        Get
            If Me.Years.HasValue Then Return False
            If Me.Months.HasValue Then Return False
            If Me.Days.HasValue Then Return False
            If Me.Hours.HasValue Then Return False
            If Me.Minutes.HasValue Then Return False

            Return True
        End Get
    End Property
#End Region ' Properties

    ''' <summary>
    ''' Clearing through the string setters resets both the text and the integer of each unit and
    ''' raises notifications for both.
    ''' </summary>
    Public Sub Clear()
        Me.YearsString = Nothing
        Me.MonthsString = Nothing
        Me.DaysString = Nothing
        Me.HoursString = Nothing
        Me.MinutesString = Nothing
        Me.IsNegative = False
    End Sub

    ''' <summary>
    ''' Units are applied one at a time, and the order matters because AddMonths clamps to the
    ''' month's last day. From the 30th of a 31-day month followed by a 28-day month, adding 1 month
    ''' and then 1 day reaches the 1st of the month after. Adding the day first would end on the
    ''' 28th. A result outside the DateTime range makes the Add calls throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function AddTimeSpan(ByVal startDate As DateTime) As DateTime
        ' result value
        Dim resultDate As DateTime = startDate

        resultDate = resultDate.AddYears(Me.SignedYears)
        resultDate = resultDate.AddMonths(Me.SignedMonths)
        resultDate = resultDate.AddDays(Me.SignedDays)
        resultDate = resultDate.AddHours(Me.SignedHours)
        resultDate = resultDate.AddMinutes(Me.SignedMinutes)

        Return resultDate
    End Function
End Class
End Namespace
#End Region ' TimeSpanInfo
