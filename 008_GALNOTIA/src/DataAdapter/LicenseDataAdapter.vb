' Loads, stores and deletes licenses in the M4Licenses table, where each row keeps a whole License
' as XML in its Value column. StartDate, EndDate and M4ID sit beside it as plain columns for the
' queries to filter and sort on. The readers build SQL with the database adapter's identifier
' quotes and turn Value back into a License through XMLSerializer. SaveLicense runs the same
' serializer the other way and hands the row to NodeDataAdapter. Registration keys come from a
' row's M4Date: six digits of its tick count are hashed, either from a date given directly or
' after looking the date up by license ID.
Imports GALNOTIA.App

Namespace DataAdapter
''' <summary>
''' A dictionary from identifier type to string that adds no members of its own.
''' </summary>
Public Class DBIdentifiers

    Inherits Dictionary(Of GALNOTIA.DBInterface.IdentifierType, String)

End Class

Public Class LicenseDataAdapter
    ''' <summary>
    ''' Returns every stored license, newest StartDate first, and an empty list for an empty table.
    ''' Unlike ReadEffectiveLicenses, it does not catch exceptions from GetObject, so one unreadable
    ''' row ends the whole read.
    ''' </summary>
    Public Shared Function ReadAllLicenses() As List(Of License)
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim sql As String
        Dim licenseDataTable As DataTable
        Dim license As License
        Dim licenseList As List(Of License) = New List(Of License)
        Dim serializer As Tools.XMLSerializer(Of License)
        Dim xml As String

        serializer = New Tools.XMLSerializer(Of License)

        sql = "SELECT" & leftQuote & "Value" & rightQuote
        sql &= vbCrLf & "FROM " & leftQuote & "M4Licenses" & rightQuote
        sql &= vbCrLf & "ORDER BY " & leftQuote & "StartDate" & rightQuote & " DESC"

        licenseDataTable = M4App.DBAdapter.GetTable(sql)
        For Each dataRow As DataRow In licenseDataTable.Rows
            xml = dataRow("Value").ToString
            license = serializer.GetObject(xml)
            licenseList.Add(license)
        Next

        Return licenseList
    End Function

    ''' <summary>
    ''' Looks up one license by M4ID and requires exactly one row: no row and several rows both
    ''' throw.
    ''' </summary>
    Public Shared Function ReadLicense(licenseID As Guid) As License
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim sql As String
        Dim parameter As DBInterface.Parameter
        Dim command As DBInterface.DBCommand = New DBInterface.DBCommand
        Dim dataTable As DataTable
        Dim xml As String
        Dim serializer As Tools.XMLSerializer(Of License)

        serializer = New Tools.XMLSerializer(Of License)

        sql = "SELECT" & leftQuote & "Value" & rightQuote
        sql &= vbCrLf & "FROM " & leftQuote & "M4Licenses" & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"

        parameter = New DBInterface.Parameter
        parameter.Name = "@M4ID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = licenseID
        command.Parameters.Add(parameter)

        command.CommandText = sql
        dataTable = M4App.DBAdapter.GetTable(command)

        Select Case dataTable.Rows.Count
            Case 0
                Throw New Exception("No license found. ID: " & licenseID.ToString)
            Case 1
                ' An empty Value throws inside this Try, so it reaches the caller wrapped as the
                ' inner exception of the generic reading error, just like a deserialization
                ' failure.
                Try
                    xml = dataTable.Rows(0)("Value").ToString
                    If xml = "" Then Throw New Exception("No XML found. License ID: " & licenseID.ToString)
                    Return serializer.GetObject(xml)
                Catch ex As Exception
                    Throw New Exception("Exception reading license from XML. License ID: " & licenseID.ToString, ex)
                End Try
            Case Else
                Throw New Exception("Multiple licenses found. License ID: " & licenseID.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Returns the licenses whose StartDate to EndDate range contains today's server date, with
    ''' both ends inclusive, so a license running from the 1st to the 31st is returned on both days.
    ''' Each license is paired with the key computed from its own M4Date. A row that fails to
    ''' deserialize or convert is logged and skipped, so the list can be shorter than the result
    ''' set.
    ''' </summary>
    Public Shared Function ReadEffectiveLicenses() As List(Of LicenseInfo)
        Dim sql As String
        Dim xml As String
        Dim command As DBInterface.DBCommand = New DBInterface.DBCommand
        Dim dataTable As DataTable
        Dim parameter As DBInterface.Parameter
        Dim serializer As Tools.XMLSerializer(Of License)
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote

        serializer = New Tools.XMLSerializer(Of License)

        sql = "SELECT" & leftQuote & "Value" & rightQuote & ","
        sql &= vbCrLf & leftQuote & "M4Date" & rightQuote
        sql &= vbCrLf & "FROM " & leftQuote & "M4Licenses" & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "StartDate" & rightQuote & " <= @CurrentDate"
        sql &= vbCrLf & "AND " & leftQuote & "EndDate" & rightQuote & " >= @CurrentDate"

        parameter = New DBInterface.Parameter
        parameter.Name = "@CurrentDate"
        parameter.DataType = ApplicationModel.DataType.DateData
        ' Only the date part of the server time is compared, so the result stays the same
        ' throughout one server day.
        parameter.Value = M4App.DBAdapter.ServerTime.Date
        command.Parameters.Add(parameter)

        command.CommandText = sql
        dataTable = M4App.DBAdapter.GetTable(command)

        Dim licenseList As List(Of LicenseInfo) = New List(Of LicenseInfo)

        For Each row As System.Data.DataRow In dataTable.Rows
            Try
                xml = row("Value").ToString
                Dim licenseInfo As LicenseInfo = New LicenseInfo
                licenseInfo.License = serializer.GetObject(xml)
                licenseInfo.RegistrationKey = LicenseDataAdapter.GetRegistrationKey(CDate(row("M4Date")))
                licenseList.Add(licenseInfo)
            Catch ex As Exception
                Tools.LogManager.LogException("Exception in LicenseDataAdapter.ReadEffectiveLicenses.", ex)
            End Try
        Next

        Return licenseList
    End Function

    ''' <summary>
    ''' Returns Nothing when no license has this ID, and ReadLicenseDate throws when several do.
    ''' Otherwise the result is the same key ReadEffectiveLicenses attaches to that row.
    ''' </summary>
    Public Shared Function GetRegistrationKey(licenseID As Guid) As String
        Dim licenseDate As Date?
        licenseDate = LicenseDataAdapter.ReadLicenseDate(licenseID)
        If licenseDate Is Nothing Then
            Return Nothing
        Else
            Return GetRegistrationKey(licenseDate.Value)
        End If
    End Function

    Public Shared Function GetRegistrationKey(m4Date As Date) As String
        Dim ticks As String
        Dim registrationKey As String
        Dim shaHashProvider As GALNOTIA.Encryption.SHAHashProvider

        'Der Registrierungsschlüssel besteht aus 6 Ziffern der Ticks des Datums in invarianter Kultur, beginnend an der zehntletzten Stelle, und wird anschließend gehasht.
        ticks = m4Date.Ticks.ToString(M4App.InvariantCulture)
        ' The tick string needs at least ten digits or Substring throws. For an 18-digit string
        ' such as 123456789012345678 the start index is 8, so the six digits taken are 901234 and
        ' the last four are ignored.
        registrationKey = ticks.Substring(ticks.Length - 10, 6)

        shaHashProvider = New GALNOTIA.Encryption.SHAHashProvider
        ' Callers only ever get this hash, never the six raw digits.
        registrationKey = shaHashProvider.GetHash(registrationKey)

        Return registrationKey
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown ID so GetRegistrationKey can pass that on, but throws on
    ''' duplicate rows rather than picking one.
    ''' </summary>
    Private Shared Function ReadLicenseDate(licenseID As Guid) As Date?
        Dim sql As String
        Dim leftQuote As String = M4App.DBAdapter.LeftQuote
        Dim rightQuote As String = M4App.DBAdapter.RightQuote
        Dim parameter As DBInterface.Parameter
        Dim command As DBInterface.DBCommand = New DBInterface.DBCommand

        sql = "SELECT" & leftQuote & "M4Date" & rightQuote
        sql &= vbCrLf & "FROM " & leftQuote & "M4Licenses" & rightQuote
        sql &= vbCrLf & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"

        parameter = New DBInterface.Parameter
        parameter.Name = "@M4ID"
        parameter.DataType = ApplicationModel.DataType.GUIDData
        parameter.Value = licenseID
        command.Parameters.Add(parameter)
        command.CommandText = sql
        Dim dataTable As DataTable = M4App.DBAdapter.GetTable(command)

        Select Case dataTable.Rows.Count
            Case 0
                Return Nothing
            Case 1
                Return CDate(dataTable.Rows(0)("M4Date"))
            Case Else
                Throw New Exception("Exception in LicenseDataAdapter.ReadLicenseDate: Multiple licenses found. License ID: " & licenseID.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Writes through NodeDataAdapter under the M4Licenses root node, keyed by LicenseID so
    ''' ReadLicense and DeleteLicense find the row by the same M4ID. The separate fields copy values
    ''' out of the license so the SQL here can filter and sort on StartDate and EndDate. Value keeps
    ''' the full XML that the readers deserialize.
    ''' </summary>
    Public Shared Sub SaveLicense(license As License)
        Dim xml As String
        Dim nodeData As NodeData
        Dim serializer As GALNOTIA.Tools.XMLSerializer(Of License)

        serializer = New GALNOTIA.Tools.XMLSerializer(Of License)
        xml = serializer.GetXML(license)

        nodeData = New NodeData(M4App.AppModelDataNode.AppDataModel.GetRootNode("M4Licenses"))
        nodeData.M4ID = license.LicenseID
        nodeData.FieldValues.Add("Title", license.Title)
        nodeData.FieldValues.Add("StartDate", license.StartDate)
        nodeData.FieldValues.Add("EndDate", license.EndDate)
        nodeData.FieldValues.Add("NumberUsers", license.NumberUsers)
        nodeData.FieldValues.Add("Value", xml)

        NodeDataAdapter.WriteNode(nodeData)

    End Sub

    ''' <summary>
    ''' Passes NodeDataAdapter.DeleteNode a NodeData that carries only the M4Licenses root node and
    ''' the license ID.
    ''' </summary>
    Public Shared Sub DeleteLicense(licenseID As Guid)
        Dim nodeData As NodeData

        nodeData = New NodeData(M4App.AppModelDataNode.AppDataModel.GetRootNode("M4Licenses"))
        nodeData.M4ID = licenseID

        NodeDataAdapter.DeleteNode(nodeData)
    End Sub

End Class
End Namespace
