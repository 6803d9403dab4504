' Builds a report of database status entries for a whole data model, for a single node subtree, or
' for a single field. Every GetReport overload records its report type and dates, then walks the
' items through the AddReportData overloads. Each status is passed through IsToAdd, and a table or
' field report is kept only when it has content. Only startDate reaches the filters; endDate is
' stored on the report. A status value outside the handled cases stops the build with a
' StandardException.
Imports GALNOTIA.Exceptions
Imports GALNOTIA.ApplicationModel

Public Class DBReport
	Public Property ReportType As DBReportType
	Public Property StartDate As Date?
	Public Property EndDate As Date?
	''' <summary>
	''' Has a value only when both dates are set. For example, an EndDate two days after StartDate
	''' gives 2 days, and an EndDate before StartDate gives a negative span.
	''' </summary>
	Public ReadOnly Property Duration As TimeSpan?
		Get
			If StartDate.HasValue Then
				If EndDate.HasValue Then
					Return (EndDate.Value - StartDate.Value)
				End If
			End If
			Return Nothing
		End Get
	End Property

	Public Property TableReports As New List(Of DBTableReport)

#Region "Get Report"
	Public Shared Function GetReport(dataModel As DataModel, startDate As Date, endDate As Date,
									 reportType As DBReportType) As DBReport

		Dim report As New DBReport
		report.ReportType = reportType
		report.StartDate = startDate
		report.EndDate = endDate

		' Each root node adds its own subtree, so TableReports follows the order of the roots and,
		' within each root, the order of the tree.
		For Each dataRootNode In dataModel.DataRootNodes
			AddReportData(dataRootNode, report, startDate, reportType)
		Next


		Return report
	End Function

	Public Shared Function GetReport(dataNode As DataNode, startDate As Date, endDate As Date,
									 reportType As DBReportType) As DBReport

		Dim report As New DBReport
		report.ReportType = reportType
		report.StartDate = startDate
		report.EndDate = endDate

		AddReportData(dataNode, report, startDate, reportType)

		Return report
	End Function

	Public Shared Function GetReport(dataField As DataField, startDate As Date, endDate As Date,
									 reportType As DBReportType) As DBReport
		' A single field has no node walk, so its table report is built here from the parent
		' node's header and table name.
		Dim report As New DBReport
		Dim tableReport As New DBTableReport

		report.ReportType = reportType
		report.StartDate = startDate
		report.EndDate = endDate

		tableReport.TableHeader = dataField.ParentNode.Header
		tableReport.TableName = dataField.ParentNode.TableName

		AddReportData(dataField, tableReport, startDate, reportType)

		' The report stays empty of tables when the field has no status that passes IsToAdd.
		If tableReport.HasContent Then report.TableReports.Add(tableReport)

		Return report

	End Function

	''' <summary>
	''' Adds the node's table report before those of its children, so a parent always comes before
	''' its descendants in TableReports.
	''' </summary>
	Private Shared Sub AddReportData(dataNode As DataNode, report As DBReport, startDate As Date,
								  reportType As DBReportType)

		Dim tableReport As New DBTableReport()
		tableReport.TableHeader = dataNode.Header
		tableReport.TableName = dataNode.TableName

		' A status that IsToAdd rejects leaves the table's status slot unset, which keeps
		' HasContent from counting it.
		If IsToAdd(dataNode.StatusMain, startDate, reportType) Then tableReport.StatusMain = dataNode.StatusMain
		If IsToAdd(dataNode.StatusHistory, startDate, reportType) Then tableReport.StatusHistory = dataNode.StatusHistory

		' AllFields is walked here, while DataFieldsView lists only Fields.
		For Each dataField In dataNode.AllFields
			AddReportData(dataField, tableReport, startDate, reportType)
		Next

		' The node's children are still visited when its own table report is dropped, so a child's
		' table can appear without its parent's.
		If tableReport.HasContent Then report.TableReports.Add(tableReport)

		For Each childNode In dataNode.ChildNodes
			AddReportData(childNode, report, startDate, reportType)
		Next

	End Sub

	Private Shared Sub AddReportData(dataField As DataField, tableReport As DBTableReport, startDate As Date,
								  reportType As DBReportType)

		' The field report gets the table report in its constructor but is added to FieldReports
		' only when it has content.
		Dim fieldReport As New DBFieldReport(tableReport)
		fieldReport.FieldHeader = dataField.Header
		fieldReport.ColumnName = dataField.ColumnName

		If IsToAdd(dataField.StatusMain, startDate, reportType) Then fieldReport.StatusMain = dataField.StatusMain
		If IsToAdd(dataField.StatusHistory, startDate, reportType) Then fieldReport.StatusHistory = dataField.StatusHistory

		If fieldReport.HasContent Then tableReport.FieldReports.Add(fieldReport)

	End Sub

	''' <summary>
	''' In a since-date report, any status dated before startDate is dropped first. Changed and
	''' Verified appear only in that report type. Undefined, WillBeCreatedWithFirstColumn and NotNeeded
	''' never appear.
	''' </summary>
	Private Shared Function IsToAdd(status As DBStatusData, startDate As Date, reportType As DBReportType) As Boolean
		If reportType = DBReportType.StatusUpdatesSinceDate Then
			' A status dated exactly at startDate is kept, because only earlier dates are dropped.
			If status.StatusDate < startDate Then Return False
		End If

		Select Case status.Status
			Case DBStatus.Added
				Return True
			Case DBStatus.Changed
				If reportType = DBReportType.StatusUpdatesSinceDate Then
					Return True
				Else
					Return False
				End If
			Case DBStatus.Created
				Return True
			Case DBStatus.Verified
				If reportType = DBReportType.StatusUpdatesSinceDate Then
					Return True
				Else
					Return False
				End If
			Case DBStatus.Exception
				Return True
			Case DBStatus.Refuted
				Return True
			Case DBStatus.Altered
				Return True
			Case DBStatus.Undefined, DBStatus.WillBeCreatedWithFirstColumn
				Return False
			Case DBStatus.CreationAborted, DBStatus.NegativeResultIgnored
				Return True
			Case DBStatus.NotNeeded
				Return False
			' Any status value added later must be placed in one of these cases, or every report
			' that meets it throws.
			Case Else
				Throw New StandardException("Exception in DBReport.IsToAdd: Unexpected status type: " &
											status.Status.ToString)
		End Select

	End Function

#End Region

End Class
