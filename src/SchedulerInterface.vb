' Reads appointments, patients, offices, providers and scheduler tasks from a SQL Server database
' into caller-supplied ArrayLists of the nested structures, and writes task records and
' appointment confirmation status back. Each public method forwards to a private FromDb or ToDB
' routine. That routine opens a fresh connection through IsConnectedToDB, builds a SQL string,
' reads or writes, and closes the connection in a Finally block, so no connection stays open
' between calls. Connection details come from an application config file, which CheckForConfigFile
' may first copy from an install folder found in the registry. Failures surface as a return code
' of 1, or as a wrapped exception when debug mode is on.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient

Imports melralin.solutions.swdbhelper
Imports melralin.solutions.globals

''' <summary>
''' Public methods return 0 on success and 1 when the connection fails or, outside debug mode, when
''' the query throws. The passed list is cleared only after a connection opens, so on a failed
''' connection it keeps its earlier contents.
''' </summary>
Public Class SchedulerInterface

    ''' <summary>
    ''' One appointment row. Duration is the number of minutes between start and end, computed by
    ''' datediff in the query. OfficeId is reached through the appointment's case. Status is parsed
    ''' from the status description text, or forced to Removed for rows read from the
    ''' removed-appointments table.
    ''' </summary>
    Public Structure AppointmentDataStruct
        Public AppointmentId As Integer
        Public PatientId As Integer
        Public ProviderId As Integer
        Public OfficeId As Integer
        Public StartDateTime As Date
        Public Duration As Integer
        Public CreateDate As DateTime
        Public Status As AppointmentStatus
    End Structure

    ''' <summary>
    ''' Member names must match the appointment_status description text exactly, because
    ''' GetAppointmentInfoFromDb converts that text with Enum.Parse; Removed is also assigned
    ''' directly to rows read from appointments_removed.
    ''' </summary>
    Public Enum AppointmentStatus
        None
        Confirmed
        Rescheduled
        Arrived
        Completed
        Cancelled
        Removed
    End Enum

    Public Structure OfficeDataStruct
        Public OfficeId As Integer
        Public OfficeName As String
        Public Address1 As String
        Public Address2 As String
        Public City As String
        Public State As String
        Public Zip As String
        Public Phone1 As String
        Public Phone2 As String
    End Structure

    ''' <summary>
    ''' PhoneNumbers holds PhoneNumberStruct values and EmailAddresses holds EmailAddressStruct
    ''' values. Each patient gets its own new lists, which are empty when the row has no usable
    ''' numbers or address.
    ''' </summary>
    Public Structure PatientDataStruct
        Public PatientId As Integer
        Public FirstName As String
        Public LastName As String
        Public MiddleName As String
        Public DateOfBirth As Date
        Public Sex As String
        Public CreateDateTime As DateTime
        Public PhoneNumbers As ArrayList
        Public EmailAddresses As ArrayList
        Public Active As Boolean
    End Structure

    ''' <summary>
    ''' PhoneType is Phone1, Phone2 or Cell as set by GetPatientInfoFromDb. PhoneExt stays Nothing
    ''' for Cell entries because no extension column is read for the mobile number.
    ''' </summary>
    Public Structure PhoneNumberStruct
        Public PhoneType As String
        Public PhoneNumber As String
        Public PhoneExt As String
    End Structure

    Public Structure EmailAddressStruct
        Public EmailType As String
        Public EmailAddress As String
    End Structure

    Public Structure ProviderDataStruct
        Public ProviderId As Integer
        Public FirstName As String
        Public LastName As String
        Public Phone1 As String
        Public Phone2 As String
    End Structure

    ''' <summary>
    ''' None means no status filter in GetTasksFromDb and an empty status string when saved by
    ''' AddNewTasksToDB. The names Pending and Completed are also the literal text stored in
    ''' scheduler_tasks.status.
    ''' </summary>
    Public Enum TaskStatus
        None
        Pending
        Completed
    End Enum

    ''' <summary>
    ''' TaskId is the table's own key, assigned as the current maximum plus one on insert.
    ''' ExternalTaskId is the caller's key, and AddNewTasksToDB matches on it to decide between
    ''' update and insert.
    ''' </summary>
    Public Structure TaskStruct
        Public TaskId As Integer
        Public ExternalTaskId As Integer
        Public TypeKey As String
        Public TypeName As String
        Public PriorityLevel As Integer
        Public Message As String
        Public TaskDate As DateTime
        Public TaskUpdateDate As DateTime
        Public TaskDataKey As String
        Public TaskDataValue As String
        Public Status As TaskStatus
    End Structure

    ''' <summary>
    ''' Holds only the connection opened by the current call. IsConnectedToDB assigns it and
    ''' CloseConnectionToDB closes it and resets it to Nothing, so every database routine pairs
    ''' those two calls.
    ''' </summary>
    Private DbConnection1 As SqlConnection
    ''' <summary>
    ''' When True, database and config failures are wrapped and rethrown instead of becoming a False
    ''' or a return code of 1.
    ''' </summary>
    Private _DebugMode As Boolean
    ''' <summary>
    ''' Filled once by Initialize from scheduler_interfaces; they stay Nothing if the connection
    ''' could not be made or no matching row exists.
    ''' </summary>
    Private ClientAccessKeyId As String
    Private ClientSecretKey As String
    ''' <summary>
    ''' Gates console output and message boxes on failure; it starts False and matters only while
    ''' _DebugMode is True.
    ''' </summary>
    Private _ShowDebugMessages As Boolean = False

    ''' <summary>
    ''' Debug mode stays False, so any failure while loading the client keys during construction is
    ''' swallowed and the keys remain Nothing.
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' The flag is set before Initialize so that a failed connection during construction already
    ''' throws instead of silently leaving the keys unset.
    ''' </summary>
    Public Sub New(ByVal debugMode As Boolean)
        _DebugMode = debugMode
        Initialize()

        If _DebugMode = True Then
            Console.WriteLine("Debug Mode is on!!")
        End If
    End Sub

    ''' <summary>
    ''' Loads the client access key id and secret key from the row with scheduler_interface_id 1; if
    ''' several rows came back, the last one read would win. CloseConnectionToDB is called either
    ''' way and does nothing when no connection was opened.
    ''' </summary>
    Private Sub Initialize()
        Dim dr As SqlDataReader
        Dim sSql As String

        ' Without a connection the keys are left unset, and outside debug mode no error reaches
        ' the caller.
        If IsConnectedToDB() = True Then
            sSql = "select client_access_key_id, client_secret_key " & _
                     "from scheduler_interfaces where scheduler_interface_id=1"
            dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)

            Do While dr.Read()
                ClientAccessKeyId = sNullToEmpty(dr.Item(0))
                ClientSecretKey = sNullToEmpty(dr.Item(1))
            Loop
            dr.Close()
        End If
        CloseConnectionToDB()
    End Sub

    ''' <summary>
    ''' Returns the value cached at construction; it does not re-read the database.
    ''' </summary>
    Public Function GetClientAccessKeyID() As String
        Return ClientAccessKeyId
    End Function

    Public Function GetClientSecretKey() As String
        Return ClientSecretKey
    End Function

    ''' <summary>
    ''' A patientId above 0 returns only patients with a larger id, so passing the last id already
    ''' received fetches later additions; 0 returns all patients. The remaining filter arguments are
    ''' passed as Nothing.
    ''' </summary>
    Public Function GetPatients(ByVal patientId As Integer, ByVal patientList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetPatientInfoFromDb(patientId, Nothing, Nothing, Nothing, Nothing, _
                                       patientList)

        Return retCode
    End Function

    ''' <summary>
    ''' Returns every appointment whose id is greater than appointmentId, not that appointment
    ''' itself; 0 or less applies no id filter. The date and update arguments go through as Nothing,
    ''' which the query builder treats as unset.
    ''' </summary>
    Public Function GetAppointments(ByVal appointmentId As Integer, ByVal appointmentList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetAppointmentInfoFromDb(appointmentId, Nothing, Nothing, Nothing, Nothing, _
                                            Nothing, Nothing, Nothing, Nothing, appointmentList)

        Return retCode
    End Function

    ''' <summary>
    ''' Filters on appointment start date by whole days. Passing Nothing (Date.MinValue) for one
    ''' bound leaves that side open; passing it for both applies no date filter.
    ''' </summary>
    Public Function GetAppointments(ByVal startDate As Date, ByVal endDate As Date, ByVal appointmentList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetAppointmentInfoFromDb(Nothing, Nothing, Nothing, Nothing, Nothing, _
                                            Nothing, startDate, endDate, Nothing, appointmentList)

        Return retCode
    End Function

    ''' <summary>
    ''' Returns appointments updated at or after the given moment. Through a union, it also returns
    ''' removed appointments updated in the same window, each marked with status Removed.
    ''' </summary>
    Public Function GetUpdatedAppointments(ByVal updateDateGreaterThan As DateTime, ByVal appointmentList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetAppointmentInfoFromDb(Nothing, Nothing, Nothing, Nothing, Nothing, _
                                            Nothing, Nothing, Nothing, updateDateGreaterThan, appointmentList)

        Return retCode
    End Function

    ''' <summary>
    ''' Same id convention as GetPatients: 0 returns every office, and a positive id returns offices
    ''' with larger ids.
    ''' </summary>
    Public Function GetOffices(ByVal officeId As Integer, ByVal officeList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetOfficesFromDb(officeId, officeList)

        Return retCode
    End Function

    ''' <summary>
    ''' Same id convention as GetOffices, applied to provider_id.
    ''' </summary>
    Public Function GetProviders(ByVal providerId As Integer, ByVal providerList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetProvidersFromDb(providerId, providerList)

        Return retCode
    End Function

    ''' <summary>
    ''' Adds or updates the row keyed on externalTaskId. Only Pending and Completed are stored as
    ''' status text; any other value stores an empty string.
    ''' </summary>
    Public Function UpdateTask(ByVal externalTaskId As Integer, ByVal typeKey As String, ByVal typeName As String, _
                              ByVal priorityLevel As Integer, ByVal message As String, ByVal dataKey As String, _
                              ByVal dataValue As String, ByVal status As TaskStatus) As Integer
        Dim retCode As Integer

        'Add or update the task in the scheduler_tasks DB table
        retCode = AddNewTasksToDB(externalTaskId, typeKey, typeName, priorityLevel, message, dataKey, dataValue, status)

        Return retCode
    End Function

    ''' <summary>
    ''' External id filtering is disabled by passing Nothing, which arrives as 0. The dates filter
    ''' on the task's last update time, not its creation time, and status None returns tasks of
    ''' every status.
    ''' </summary>
    Public Function GetTasks(ByVal startDate As Date, ByVal endDate As Date, ByVal status As TaskStatus, ByVal taskList As ArrayList) As Integer
        Dim retCode As Integer

        retCode = GetTasksFromDb(Nothing, startDate, endDate, status, taskList)

        Return retCode
    End Function

    ''' <summary>
    ''' Returns the integer code boxed in an Object: 0 on success or when appointmentId is below 1,
    ''' and 1 on failure outside debug mode.
    ''' </summary>
    Public Function UpdateAppointmentStatus(ByVal appointmentId As Integer, ByVal confirmStatus As AppointmentStatus) As Object
        Dim retCode As Integer

        retCode = UpdateAppointmentStatusToDB(appointmentId, confirmStatus)

        Return retCode
    End Function

    ''' <summary>
    ''' Ensures the config file exists beside the running executable, copying it from the installed
    ''' application folder if absent. The install location comes from the Location value of a
    ''' registry key, tried first in the normal view and then under Wow6432Node. AppStart.config in
    ''' that location names the application folder, and the config file in that folder is copied.
    ''' Returns True when the file is present or was copied.
    ''' </summary>
    Private Function CheckForConfigFile() As Boolean
        Try
            ' When the config is already in the startup folder, no registry or copy work is done.
            If File.Exists(Application.StartupPath & "\privivo.exe.config") = True Then
                Return True
            Else
                ' Create an XML Document
                Dim xmlDoc As New XmlDocument()
                Dim nodes As XmlNodeList = Nothing
                Dim element As XmlElement = Nothing

                ' registry keys holding the install location
                Dim keyPath As String = "SOFTWARE\Melralin Solutions"
                Dim x64KeyPath As String = "SOFTWARE\Wow6432Node\Melralin Solutions"
                Dim registryKey As Microsoft.Win32.RegistryKey = Nothing
                Dim locationName As String = String.Empty
                Dim folderName As String = String.Empty
                Dim configFilePath As String = String.Empty

                Try
                    ' The key is opened read-only. If neither key exists, registryKey stays
                    ' Nothing and the GetValue call throws; the outer Catch turns that into False,
                    ' or into a wrapped exception in debug mode.
                    registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath, False)
                    If registryKey Is Nothing Then
                        registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x64KeyPath, False)
                    End If
                    locationName = registryKey.GetValue("Location").ToString
                    registryKey.Close()


                    If File.Exists(locationName + "\AppStart.config") = True Then
                        xmlDoc.Load(locationName + "\AppStart.config")
                        nodes = xmlDoc.GetElementsByTagName("AppFolderName")
                        ' Only the first AppFolderName element is used.
                        If nodes.Count > 0 Then
                            element = DirectCast(nodes.Item(0), XmlElement)
                        End If
                        
                        folderName = element.InnerText
                        configFilePath = locationName & "\" & folderName & "\\privivo.exe.config"
                    End If

                    ' configFilePath is still empty when AppStart.config is missing, so
                    ' File.Exists fails and the method returns False.
                    If File.Exists(configFilePath) = True Then
                        ' File.Copy does not overwrite here; it is reached only after the outer
                        ' check found no file at the destination.
                        File.Copy(configFilePath, Application.StartupPath & "\privivo.exe.config")
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As ArgumentException
                    If _DebugMode = True Then
                        If _ShowDebugMessages = True Then
                            Console.WriteLine(ex.ToString)
                        End If
                        Throw New Exception("Could not fetch config file.", ex)
                    End If
                End Try

            End If        
        Catch ex As Exception
            If _DebugMode = True Then
                If _ShowDebugMessages = True Then
                    Console.WriteLine(ex.ToString)
                End If
                Throw New Exception("Could not find config file.", ex)
            Else
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Opens DbConnection1 from settings in the local config file and reports whether that
    ''' succeeded. The dbserver, dbuser and dbpassword entries under appSettings supply the server
    ''' and login, while the database name is fixed. On success the caller holds the open connection
    ''' and must call CloseConnectionToDB. On failure it returns False, or throws a wrapped
    ''' exception in debug mode.
    ''' </summary>
    Private Function IsConnectedToDB() As Boolean
        Dim ConnectionString As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim dbServerName As String
        Dim attributeNode As XmlAttribute

        Try
            ' make sure the config file is available
            If CheckForConfigFile() = False Then
                ' This throw is caught by the Catch below and becomes a False return, or a wrapped
                ' exception in debug mode.
                Throw New System.Exception("Fail to location config file")
            End If

            ' Load XML
            doc.Load(Application.StartupPath & "\privivo.exe.config")
            ' attempt to load database location from app config
            attributeNode = doc.SelectSingleNode("configuration/appSettings/add[@key = 'dbserver']").Attributes("value")
            If Not attributeNode Is Nothing Then
                ' build server to connect to
                dbServerName = attributeNode.Value
                ' The server name and login come from the config file; the database name is fixed.
                ConnectionString = "Server=" & dbServerName & ";Database=privivo;UID=" & _
                    doc.SelectSingleNode("configuration/appSettings/add[@key = 'dbuser']").Attributes("value").Value & _
                    ";Password=" & doc.SelectSingleNode("configuration/appSettings/add[@key = 'dbpassword']").Attributes("value").Value

                DbConnection1 = New SqlConnection(ConnectionString)
                DbConnection1.Open()
            Else
                ' Reached when the dbserver entry exists but has no value attribute. Outside debug
                ' mode this returns False with no connection opened.
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        Console.WriteLine("Failure connecting to PriviVo server.")
                    End If
                    Throw New Exception("Failure connecting to PriviVo server.")
                Else
                    Return False
                End If

            End If

            Return True
        Catch ex As Exception
            If _DebugMode = True Then
                If _ShowDebugMessages = True Then
                    Console.WriteLine(ex.ToString)
                End If
                Throw New Exception("Failure connecting to PriviVo server.", ex)
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when no connection is open. Resetting the field lets the next IsConnectedToDB
    ''' create a new connection.
    ''' </summary>
    Private Sub CloseConnectionToDB()
        If Not (DbConnection1 Is Nothing) Then

            DbConnection1.Close()
            DbConnection1 = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Computes the next key for a table as the column's current maximum plus one. It reads over
    ''' the already open DbConnection1, so the caller must have connected first. For example, a
    ''' maximum of 41 gives 42, while a result of 0, or no row at all, gives 1.
    ''' </summary>
    Private Function GetTableKey(ByVal sTableName As String, ByVal sColumnName As String) As Integer
        Dim dr As SqlDataReader
        Dim iRetVal As Integer = -1
        Dim sSql As String

        ' The alias repeats the column name so the value can be read back by that name below.
        sSql = "Select max(" & sColumnName & ") " & sColumnName & " from " & sTableName

        dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)
        If dr.Read() Then
            iRetVal = intNullToEmpty(dr.Item(sColumnName))
            ' Nothing for an Integer is 0, so both tests check for zero.
            If iRetVal = 0 Or iRetVal = Nothing Then
                iRetVal = 1
            Else
                ' increment for next key
                iRetVal = iRetVal + 1
            End If
        Else
            iRetVal = 1
        End If
        dr.Close()
        Return iRetVal
    End Function

    ''' <summary>
    ''' Builds one appointment query from whichever filters are set, treating 0 and Nothing as
    ''' unset, and fills appointmentList. The base join always produces a WHERE clause, and each
    ''' active filter is appended with and. When updateDt is set, a second select over
    ''' appointments_removed is attached with union all. The literal in column 0 ('Updated' or
    ''' 'Removed') tells the reader loop which table a row came from.
    ''' </summary>
    Private Function GetAppointmentInfoFromDb(ByVal appointmentId As Integer, ByVal patientId As Integer, _
                                              ByVal providerId As Integer, ByVal visitTypeId As Integer, _
                                              ByVal serviceTypeId As Integer, ByVal caseId As Integer, _
                                              ByVal startDate As Date, ByVal endDate As Date, _
                                              ByVal updateDt As DateTime, _
                                              ByVal appointmentList As ArrayList) As Integer
        Dim dr As SqlDataReader

        Dim sSql As String
        Dim sSelectSql, sSelectSqlUpdates, sFromSql, sWhereSql As String
        Dim retCode As Integer

        sSelectSql = ""
        sSelectSqlUpdates = ""
        sWhereSql = ""
        sFromSql = ""
        sSql = ""
        retCode = 0

        If IsConnectedToDB() = True Then
            Try
                appointmentList.Clear()

                ' the base select statement since we want multiple acceptable values
                sSelectSql = "select 'Updated', a.appointment_id, a.patient_id, a.provider_id, " & _
                             "a.start_dt, a.end_dt,  " & _
                             "datediff(minute, a.start_dt,a.end_dt) duration, " & _
                             "o.office_id, a.create_dt, s.description "
                ' Appointments reach offices only through their case, which is why cases is
                ' joined.
                sFromSql = "from appointments a, cases c, offices o, appointment_status s "

                ' have to have this here since the program creates the base where caluse
                sWhereSql = " a.case_id=c.case_id and c.office_id*=o.office_id " & _
                            "and a.status_id*=s.status_id "

                ' the caller may request all appointments after a given appointment id
                If appointmentId > 0 Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.appointment_id > " & appointmentId.ToString & " "
                End If

                ' Nothing for a Date is Date.MinValue, so these three blocks choose a case by
                ' which bounds differ from that default. Format u yields yyyy-MM-dd HH:mm:ssZ, and
                ' Substring(0, 10) keeps just the date part. The end bound is moved one day
                ' forward so appointments during the end day are included; an end date of day D
                ' produces the bound D+1 at midnight.
                If Not startDate = Nothing And Not endDate = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.start_dt between '" & _
                                startDate.ToString("u").Substring(0, 10) & "' and '" & _
                                endDate.AddDays(1).ToString("u").Substring(0, 10) & "' "
                End If

                ' With only a start date, rows must start strictly after midnight of the start
                ' day, so an appointment at exactly midnight on that day is left out.
                If Not startDate = Nothing And endDate = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.start_dt > '" & _
                                startDate.ToString("u").Substring(0, 10) & "' "
                End If

                ' With only an end date, rows must start before midnight of the following day,
                ' which covers the whole end day.
                If startDate = Nothing And Not endDate = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.start_dt < '" & _
                                endDate.AddDays(1).ToString("u").Substring(0, 10) & "' "
                End If

                ' Substring(0, 19) keeps the date and time to the second, and >= includes rows
                ' updated exactly at that moment.
                If Not updateDt = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.update_dt >= '" & _
                                updateDt.ToString("u").Substring(0, 19) & "' "

                    ' The removed-appointments select repeats the same joins and update filter but
                    ' none of the id or date filters, so removed rows are selected by update time
                    ' alone.
                    sSelectSqlUpdates = " union all select 'Removed', a.appointment_id, " & _
                                "a.patient_id, a.provider_id, a.start_dt, a.end_dt,  " & _
                                "datediff(minute, a.start_dt,a.end_dt) duration, " & _
                                "o.office_id, a.create_dt, s.description " & _
                                " FROM appointments_removed a, cases c, offices o, appointment_status s " & _
                                " WHERE a.case_id=c.case_id and c.office_id*=o.office_id" & _
                                " and a.update_dt >= '" & updateDt.ToString("u").Substring(0, 19) & "' " & _
                                " and a.status_id*=s.status_id"
                End If

                sSql = sSelectSql & sFromSql
                ' The WHERE text is never empty here because of the base join conditions, so the
                ' union part is always attached when it was built.
                If sWhereSql <> "" Then
                    sSql = sSql & "where " & sWhereSql & sSelectSqlUpdates
                End If

                dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)
                Do While dr.Read()
                    Dim appointmentData As New AppointmentDataStruct

                    appointmentData.AppointmentId = intNullToEmpty(dr.Item("appointment_id"))
                    appointmentData.PatientId = intNullToEmpty(dr.Item("patient_id"))
                    appointmentData.StartDateTime = dtNullToEmpty(dr.Item("start_dt"))
                    appointmentData.Duration = intNullToEmpty(dr.Item("duration"))
                    appointmentData.ProviderId = intNullToEmpty(dr.Item("provider_id"))
                    appointmentData.OfficeId = intNullToEmpty(dr.Item("office_id"))
                    appointmentData.CreateDate = dtNullToEmpty(dr.Item("create_dt"))
                    ' Enum.Parse is case-sensitive and throws on text that is not a member name,
                    ' which sends the whole call to the Catch. A null or empty description leaves
                    ' Status as None.
                    If sNullToEmpty(dr.Item("description")) <> "" Then
                        appointmentData.Status = [Enum].Parse(GetType(AppointmentStatus), sNullToEmpty(dr.Item("description")))
                    End If
                    ' This runs after the parse, so a row from appointments_removed is reported as
                    ' Removed whatever its stored status.
                    If sNullToEmpty(dr.Item(0)) = "Removed" Then
                        appointmentData.Status = AppointmentStatus.Removed
                    End If

                    ' Structures are value types and appointmentData is declared inside the loop,
                    ' so each Add stores a separate fresh row.
                    appointmentList.Add(appointmentData)
                Loop
                dr.Close()
            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to retreive appointments. Error 1001")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to retreive appointments. Error 1001", ex)
                Else
                    retCode = 1
                End If
            Finally
                ' Runs on both success and failure, including when the exception is rethrown in
                ' debug mode.
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Fills officeList with every office, or, when officeId is positive, with those whose
    ''' office_id exceeds it. No other filter exists, so the WHERE clause is omitted entirely when
    ''' officeId is 0 or less.
    ''' </summary>
    Private Function GetOfficesFromDb(ByVal officeId As Integer, ByVal officeList As ArrayList) As Integer
        Dim dr As SqlDataReader

        Dim sSql As String
        Dim sSelectSql, sFromSql, sWhereSql As String
        Dim retCode As Integer
        Dim officeData As OfficeDataStruct

        sSelectSql = ""
        sFromSql = ""
        sSql = ""
        sWhereSql = ""
        retCode = 0

        If IsConnectedToDB() = True Then
            Try
                officeList.Clear()

                ' the base select statement since we want multiple acceptable values
                sSelectSql = "select office_id, name, address1, address2, " & _
                             "city, state, zip, phone1, phone2 "
                sFromSql = "from offices "

                ' have to have this here since the program creates the base where caluse
                sWhereSql = ""

                ' intially the caller may request all updated info greater than a passed office id
                If officeId > 0 Then
                    ' get all updated office info after the last office id completed
                    sWhereSql = " office_id > " & officeId.ToString & " "
                End If

                ' With officeId 5, for example, the statement ends in where office_id > 5; with 0
                ' it has no WHERE clause.
                sSql = sSelectSql & sFromSql

                If Not sWhereSql = "" Then
                    sSql = sSql & "where " & sWhereSql
                End If

                dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)
                Do While dr.Read()
                    ' Resetting the reused structure to its default clears every field before the
                    ' row is read, so no value carries over from the previous office.
                    officeData = Nothing

                    officeData.OfficeId = intNullToEmpty(dr.Item("office_id"))
                    officeData.OfficeName = sNullToEmpty(dr.Item("name"))
                    officeData.Address1 = sNullToEmpty(dr.Item("address1"))
                    officeData.Address2 = sNullToEmpty(dr.Item("address2"))
                    officeData.City = sNullToEmpty(dr.Item("city"))
                    officeData.State = sNullToEmpty(dr.Item("state"))
                    officeData.Zip = sNullToEmpty(dr.Item("zip"))
                    officeData.Phone1 = sNullToEmpty(dr.Item("phone1"))
                    officeData.Phone2 = sNullToEmpty(dr.Item("phone2"))

                    ' Add boxes a copy of the structure, so later changes to officeData do not
                    ' alter entries already in the list.
                    officeList.Add(officeData)
                Loop
                dr.Close()
            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to retreive offices. Error 1002")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to retreive offices. Error 1002", ex)
                Else
                    retCode = 1
                End If
            Finally
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Follows the pattern of GetOfficesFromDb for the providers table: the same id-after
    ''' convention, the same reset-then-copy per row, and the same error handling with its own error
    ''' number.
    ''' </summary>
    Private Function GetProvidersFromDb(ByVal providerId As Integer, ByVal providerList As ArrayList) As Integer
        Dim dr As SqlDataReader

        Dim sSql As String
        Dim sSelectSql, sFromSql, sWhereSql As String
        Dim retCode As Integer
        Dim providerData As ProviderDataStruct

        sSelectSql = ""
        sFromSql = ""
        sSql = ""
        sWhereSql = ""
        retCode = 0

        If IsConnectedToDB() = True Then
            Try
                providerList.Clear()

                ' the base select statement since we want multiple acceptable values
                sSelectSql = "select provider_id, first_name, last_name, phone1, " & _
                             "phone2 "
                sFromSql = "from providers "

                ' have to have this here since the program creates the base where caluse
                sWhereSql = ""

                ' intially the caller may request all updated info greater than a passed provider id
                If providerId > 0 Then
                    ' get all updated provider info after the last provider id completed
                    sWhereSql = " provider_id > " & providerId.ToString & " "
                End If

                sSql = sSelectSql & sFromSql

                If Not sWhereSql = "" Then
                    sSql = sSql & "where " & sWhereSql
                End If

                dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)
                Do While dr.Read()
                    providerData = Nothing

                    providerData.ProviderId = intNullToEmpty(dr.Item("provider_id"))
                    providerData.FirstName = sNullToEmpty(dr.Item("first_name"))
                    providerData.LastName = sNullToEmpty(dr.Item("last_name"))
                    providerData.Phone1 = sNullToEmpty(dr.Item("phone1"))
                    providerData.Phone2 = sNullToEmpty(dr.Item("phone2"))

                    providerList.Add(providerData)
                Loop
                dr.Close()
            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to retreive providers. Error 1003")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to retreive providers. Error 1003", ex)
                Else
                    retCode = 1
                End If
            Finally
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Fills patientList with one PatientDataStruct per patient row, optionally limited to ids
    ''' above patientId. Each row's fixed phone and email columns become lists: phone_1 and phone_2
    ''' with their extensions, mobile_phone_1 as Cell, and email_address as Personal. Empty values
    ''' and the blank phone mask are skipped.
    ''' </summary>
    Private Function GetPatientInfoFromDb(ByVal patientId As Integer, ByVal sex As String, _
                                          ByVal dob As String, ByVal bHasEmail As Boolean, _
                                          ByVal bHasPhone As Boolean, ByVal patientList As ArrayList) As Integer
        Dim dr As SqlDataReader

        Dim sSql As String
        Dim sSelectSql, sFromSql, sWhereSql As String
        Dim retCode As Integer
        Dim patientData As PatientDataStruct
        Dim patientPhoneData As PhoneNumberStruct
        Dim patientPhoneNumbers As ArrayList = New ArrayList
        Dim patientEmailAddresses As ArrayList = New ArrayList
        Dim bActive As Boolean


        sSelectSql = ""
        sFromSql = ""
        sSql = ""
        sWhereSql = ""
        retCode = 0

        If IsConnectedToDB() = True Then
            Try
                patientList.Clear()
                patientPhoneNumbers.Clear()
                patientEmailAddresses.Clear()

                ' the base select statement since we want multiple acceptable values
                sSelectSql = "select patient_id, first_name, last_name, middle_initial, " & _
                             "date_of_birth, sex, create_dt, phone_1, phone_2,  " & _
                             "ext_1, ext_2, mobile_phone_1, email_address, status "
                sFromSql = "from patient "

                ' have to have this here since the program creates the base where caluse
                sWhereSql = ""

                ' intially the caller may request all updated patient info greater than a passed patient id
                If patientId > 0 Then
                    ' get all updated patient info after the last patient id completed
                    sWhereSql = " patient_id > " & patientId.ToString & " "
                End If

                sSql = sSelectSql & sFromSql

                If Not sWhereSql = "" Then
                    sSql = sSql & "where " & sWhereSql
                End If

                dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)
                Do While dr.Read()
                    patientData = Nothing
                    ' New lists are created for each row because ArrayList is a reference type;
                    ' reusing one list would make every patient share the same phone and email
                    ' entries.
                    patientPhoneNumbers = New ArrayList
                    patientEmailAddresses = New ArrayList

                    patientPhoneNumbers.Clear()
                    patientEmailAddresses.Clear()

                    bActive = True

                    patientData.PatientId = intNullToEmpty(dr.Item("patient_id"))
                    patientData.FirstName = sNullToEmpty(dr.Item("first_name"))
                    patientData.LastName = sNullToEmpty(dr.Item("last_name"))
                    patientData.MiddleName = sNullToEmpty(dr.Item("middle_initial"))
                    patientData.DateOfBirth = dtNullToEmpty(dr.Item("date_of_birth"))
                    patientData.Sex = sNullToEmpty(dr.Item("sex"))
                    patientData.CreateDateTime = dtNullToEmpty(dr.Item("create_dt"))
                    ' Only the exact text InActive marks a patient inactive; any other status,
                    ' including null, leaves Active True.
                    If sNullToEmpty(dr.Item("status")) = "InActive" Then
                        bActive = False
                    End If
                    patientData.Active = bActive

                    ' save the different types of phone numbers

                    ' phone1
                    If sNullToEmpty(dr.Item("phone_1")) <> "" And
                      sNullToEmpty(dr.Item("phone_1")) <> "(___) ___-____" Then
                        patientPhoneData = Nothing

                        patientPhoneData.PhoneNumber = sNullToEmpty(dr.Item("phone_1"))
                        patientPhoneData.PhoneExt = sNullToEmpty(dr.Item("ext_1"))
                        patientPhoneData.PhoneType = "Phone1"

                        patientPhoneNumbers.Add(patientPhoneData)
                    End If

                    ' phone2
                    If sNullToEmpty(dr.Item("phone_2")) <> "" And
                       sNullToEmpty(dr.Item("phone_2")) <> "(___) ___-____" Then
                        patientPhoneData = Nothing

                        patientPhoneData.PhoneNumber = sNullToEmpty(dr.Item("phone_2"))
                        patientPhoneData.PhoneExt = sNullToEmpty(dr.Item("ext_2"))
                        patientPhoneData.PhoneType = "Phone2"

                        patientPhoneNumbers.Add(patientPhoneData)
                    End If

                    ' cell
                    If sNullToEmpty(dr.Item("mobile_phone_1")) <> "" And
                       sNullToEmpty(dr.Item("mobile_phone_1")) <> "(___) ___-____" Then
                        patientPhoneData = Nothing

                        patientPhoneData.PhoneNumber = sNullToEmpty(dr.Item("mobile_phone_1"))
                        patientPhoneData.PhoneType = "Cell"

                        patientPhoneNumbers.Add(patientPhoneData)
                    End If

                    ' save the different types of email addresses
                    ' personal email
                    If sNullToEmpty(dr.Item("email_address")) <> "" Then
                        Dim patientEmailData As New EmailAddressStruct

                        patientEmailData.EmailAddress = sNullToEmpty(dr.Item("email_address"))
                        patientEmailData.EmailType = "Personal"

                        patientEmailAddresses.Add(patientEmailData)
                    End If

                    ' assign the phone list and email list to the patient list
                    patientData.PhoneNumbers = patientPhoneNumbers
                    patientData.EmailAddresses = patientEmailAddresses

                    ' add the patient to the list of patient data
                    patientList.Add(patientData)

                Loop
                dr.Close()

            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to retreive patients. Error 1004")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to retreive patients. Error 1004", ex)
                Else
                    retCode = 1
                End If
            Finally
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Builds a scheduler_tasks query from the optional external id, date range and status filters,
    ''' each appended with and, and fills taskList. The date bounds follow the same whole-day rules
    ''' as the appointment query but apply to update_dt. Status text is mapped back to TaskStatus by
    ''' exact match, and any other text leaves None.
    ''' </summary>
    Private Function GetTasksFromDb(ByVal externalTaskId As Integer, ByVal startDate As Date, _
                                    ByVal endDate As Date, ByVal status As TaskStatus, _
                                    ByVal taskList As ArrayList) As Integer
        Dim dr As SqlDataReader

        Dim sSql As String
        Dim sSelectSql, sFromSql, sWhereSql As String
        Dim retCode As Integer
        Dim taskData As TaskStruct
        Dim statusString As String

        sSelectSql = ""
        sFromSql = ""
        sSql = ""
        sWhereSql = ""
        retCode = 0

        If IsConnectedToDB() = True Then
            Try
                taskList.Clear()

                ' the base select statement since we want multiple acceptable values
                sSelectSql = "select a.task_id, a.type_key, a.type_name, a.priority_level, " & _
                             "a.task_message, a.task_dt, a.task_data_key, a.task_data_value, " & _
                             "a.update_dt, a.status, a.external_task_id "
                sFromSql = "from scheduler_tasks a "

                ' have to have this here since the program creates the base where caluse
                sWhereSql = ""

                ' intially the caller may request all updated info greater than a passed task id
                If externalTaskId > 0 Then
                    ' get all updated tasks after the last task id completed
                    sWhereSql = " a.external_task_id > " & _
                                externalTaskId.ToString & " "
                End If

                ' With both bounds set, update_dt must lie from midnight of the start day through
                ' midnight after the end day.
                If Not startDate = Nothing And Not endDate = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.update_dt between '" & _
                                startDate.ToString("u").Substring(0, 10) & "' and '" & _
                                endDate.AddDays(1).ToString("u").Substring(0, 10) & "' "
                End If

                If Not startDate = Nothing And endDate = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.update_dt > '" & _
                                startDate.ToString("u").Substring(0, 10) & "' "
                End If

                If startDate = Nothing And Not endDate = Nothing Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.update_dt < '" & _
                                endDate.AddDays(1).ToString("u").Substring(0, 10) & "' "
                End If

                ' TaskStatus.None adds no status condition, so tasks of every status are returned.
                If status = TaskStatus.Completed Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.status = 'Completed' "
                ElseIf status = TaskStatus.Pending Then
                    If sWhereSql <> "" Then
                        sWhereSql = sWhereSql & " and "
                    End If
                    sWhereSql = sWhereSql & " a.status = 'Pending' "
                End If

                sSql = sSelectSql & sFromSql

                If Not sWhereSql = "" Then
                    sSql = sSql & "where " & sWhereSql
                End If

                dr = dbHelper.ExecuteReader(DbConnection1, CommandType.Text, sSql)
                Do While dr.Read()
                    taskData = Nothing

                    taskData.TaskId = intNullToEmpty(dr.Item("task_id"))
                    taskData.ExternalTaskId = intNullToEmpty(dr.Item("external_task_id"))
                    taskData.TypeKey = sNullToEmpty(dr.Item("type_key"))
                    taskData.TypeName = sNullToEmpty(dr.Item("type_name"))
                    taskData.PriorityLevel = intNullToEmpty(dr.Item("priority_level"))
                    taskData.Message = sNullToEmpty(dr.Item("task_message"))
                    taskData.TaskDate = dtNullToEmpty(dr.Item("task_dt"))
                    taskData.TaskDataKey = sNullToEmpty(dr.Item("task_data_key"))
                    taskData.TaskDataValue = sNullToEmpty(dr.Item("task_data_value"))
                    taskData.TaskUpdateDate = dtNullToEmpty(dr.Item("update_dt"))

                    statusString = sNullToEmpty(dr.Item("status"))
                    If statusString = "Pending" Then
                        taskData.Status = TaskStatus.Pending
                    ElseIf statusString = "Completed" Then
                        taskData.Status = TaskStatus.Completed
                    End If

                    taskList.Add(taskData)
                Loop
                dr.Close()
            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to retreive scheduler tasks. Error 1005")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to retreive scheduler tasks. Error 1005", ex)
                Else
                    retCode = 1
                End If
            Finally
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Upserts one task in a single batch: if a row with the same external_task_id exists it is
    ''' updated, otherwise a new row is inserted. The free-text values go through SqlCommand
    ''' parameters, while the numeric values, status text and time offset are concatenated.
    ''' dbo.offsetdate is called with gTimeOffset to produce the stored timestamps.
    ''' </summary>
    Private Function AddNewTasksToDB(ByVal externalTaskId As Integer, ByVal typeKey As String, ByVal typeName As String, _
                                    ByVal priorityLevel As Integer, ByVal taskMessage As String, _
                                    ByVal dataKey As String, ByVal dataValue As String, _
                                    ByVal status As TaskStatus) As Integer
        Dim retCode As Integer = 0
        Dim sSqlCmd, sSqlCmd1 As String
        Dim sTaskStatus, sTaskId As String
        Dim iTaskId As Integer

        ' update the task if it already exists, otherwise insert it
        If IsConnectedToDB() = True Then
            Try
                sTaskId = ""
                sTaskStatus = ""
                ' Pending and Completed are stored by their enum names; None leaves the status as
                ' an empty string.
                If status = TaskStatus.Completed Or status = TaskStatus.Pending Then
                    sTaskStatus = status.ToString
                End If

                ' The next task_id is computed before it is known which branch will run, and it is
                ' used only by the insert branch. With a current maximum of 41, for example, a new
                ' task gets 42.
                iTaskId = GetTableKey("scheduler_tasks", "task_id")
                sTaskId = iTaskId.ToString

                ' The update branch leaves task_id and task_dt untouched and refreshes update_dt,
                ' so task_dt keeps the time of the first insert.
                sSqlCmd = "if exists( select task_id from scheduler_tasks where " & _
                                       "external_task_id=" & externalTaskId.ToString & ") " & _
                                       "update scheduler_tasks set type_key=@type_key" & _
                                       ", type_name=@type_name" & _
                                       ", priority_level=" & priorityLevel.ToString & _
                                       ", task_message=@task_message" & _
                                       ", task_data_key=@task_data_key" & _
                                       ", task_data_value=@task_data_value" & _
                                       ", update_dt=dbo.offsetdate(" & _
                                        gTimeOffset.ToString & ")" & _
                                       ", status= '" & sTaskStatus & "' " & _
                                       "where external_task_id=" & _
                                       externalTaskId.ToString & " else "

                ' The insert fills both task_dt and update_dt from dbo.offsetdate with the same
                ' offset.
                sSqlCmd1 = sSqlCmd & "insert into scheduler_tasks (task_id, external_task_id, " & _
                                        "type_key, type_name, priority_level, " & _
                                        "task_message, task_dt, task_data_key, " & _
                                        "task_data_value, update_dt, status) " & _
                                     "values (" & sTaskId & ", " & externalTaskId.ToString & ", " & _
                                       "@type_key, " & _
                                       "@type_name, " & priorityLevel.ToString & ", " & _
                                       "@task_message, dbo.offsetdate(" & _
                                        gTimeOffset.ToString & ")," & _
                                       "@task_data_key, @task_data_value,dbo.offsetdate(" & _
                                        gTimeOffset.ToString & "), '" & _
                                       sTaskStatus & "')"

                ' Using disposes the command, while the connection itself is closed in Finally.
                Using sqlCmd As New SqlCommand(sSqlCmd1, DbConnection1)
                    ' If maps a Nothing argument to an empty string, so a null string is stored as
                    ' empty text.
                    sqlCmd.Parameters.AddWithValue("@type_key", If(typeKey, String.Empty))
                    sqlCmd.Parameters.AddWithValue("@type_name", If(typeName, String.Empty))
                    sqlCmd.Parameters.AddWithValue("@task_message", If(taskMessage, String.Empty))
                    sqlCmd.Parameters.AddWithValue("@task_data_key", If(dataKey, String.Empty))
                    sqlCmd.Parameters.AddWithValue("@task_data_value", If(dataValue, String.Empty))
                    sqlCmd.ExecuteNonQuery()
                End Using

            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to add new scheduler task. Error 1006")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to add new scheduler task. Error 1006", ex)
                Else
                    retCode = 1
                End If
            Finally
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Always refreshes the appointment's update_dt. It also sets the confirmed column to 'c' for
    ''' Confirmed or 'r' for Rescheduled, while any other status touches only update_dt. Example:
    ''' appointment 17 with Confirmed gives update appointments set update_dt=dbo.offsetdate(...),
    ''' confirmed='c' where appointment_id=17.
    ''' </summary>
    Private Function UpdateAppointmentStatusToDB(ByVal appointmentId As Integer, ByVal confirmStatus As AppointmentStatus) As Integer
        Dim retCode As Integer = 0
        Dim sSqlCmd1, sSqlCmd2, sConfirmString As String

        ' Ids of 0 or less are treated as nothing to update; the method returns 0 without
        ' connecting.
        If appointmentId < 1 Then
            Return retCode
        End If

        If IsConnectedToDB() = True Then
            Try
                sSqlCmd1 = "update appointments set "

                ' Starting with update_dt keeps the SET list from ever being empty, so the
                ' statement is valid for every status.
                sSqlCmd2 = " update_dt=dbo.offsetdate(" & gTimeOffset.ToString & ") "

                If confirmStatus = AppointmentStatus.Confirmed Or _
                   confirmStatus = AppointmentStatus.Rescheduled Then
                    ' This appointment was confirmed or rescheduled so update the confirmed flag

                    If sSqlCmd2 <> "" Then
                        sSqlCmd2 = sSqlCmd2 & ", "
                    End If

                    sConfirmString = "null "
                    If confirmStatus = AppointmentStatus.Confirmed Then
                        sConfirmString = "'c'"
                    ElseIf confirmStatus = AppointmentStatus.Rescheduled Then
                        sConfirmString = "'r'"
                    Else
                        sConfirmString = "null"
                    End If

                    sSqlCmd2 = sSqlCmd2 & " confirmed=" & sConfirmString
                End If

                sSqlCmd1 = sSqlCmd1 & sSqlCmd2 & " where appointment_id=" & _
                           appointmentId.ToString

                ' An id with no matching row updates nothing and still returns 0.
                dbHelper.ExecuteNonQuery(DbConnection1, CommandType.Text, sSqlCmd1)
            Catch ex As Exception
                If _DebugMode = True Then
                    If _ShowDebugMessages = True Then
                        MessageBox.Show("Failed to update appointment confirmation status. Error 1009")
                        MessageBox.Show(ex.ToString)
                    End If
                    Throw New Exception("Failed to update appointment confirmation status. Error 1009", ex)
                Else
                    retCode = 1
                End If
            Finally
                CloseConnectionToDB()
            End Try
        Else
            retCode = 1
        End If

        Return retCode
    End Function

End Class
