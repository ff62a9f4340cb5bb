''' <summary>
''' The library's public calls as a host makes them, against the SQL Server stand-in. The tests of
''' one class run one after another; those that write touch rows that the others do not assert on.
''' </summary>
Public Class SchedulerInterfaceTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' xUnit gives every test of this class the same fixture instance; its Port is what the Finally
    ''' blocks write back into the config.
    ''' </summary>
    Private ReadOnly _db As StandInFixture

    Public Sub New(ByVal fixture As StandInFixture)
        _db = fixture
    End Sub

    ''' <summary>
    ''' Cast throws InvalidCastException if any element is not a T, so a leftover item of another
    ''' type fails the test here.
    ''' </summary>
    Private Shared Function Items(Of T)(ByVal list As ArrayList) As List(Of T)
        Return list.Cast(Of T)().ToList()
    End Function

    Private Shared Function AppointmentIds(ByVal list As ArrayList) As List(Of Integer)
        Return Items(Of Scheduler.AppointmentDataStruct)(list).Select(Function(a) a.AppointmentId).ToList()
    End Function

    <Fact>
    Public Sub Keys_ComeFromSchedulerInterfacesRowOne()
        Dim host As New Scheduler()

        ' Both keys come from the database the config points at; the NoServer test shows
        ' GetClientAccessKeyID giving Nothing when that database cannot be reached.
        Assert.Equal("key-1", host.GetClientAccessKeyID())
        Assert.Equal("secret-1", host.GetClientSecretKey())
    End Sub

    <Fact>
    Public Sub Patients_CarryPhonesEmailsAndActive_AfterTheGivenId()
        ' The list starts with a string, so the count of 2 and the casts in Items prove that
        ' GetPatients empties the list before filling it.
        Dim list As New ArrayList From {"stale"}

        Assert.Equal(0, New Scheduler().GetPatients(0, list))

        Dim ann As Scheduler.PatientDataStruct = Items(Of Scheduler.PatientDataStruct)(list).Single(Function(p) p.PatientId = 1)
        Assert.Equal(2, list.Count)
        Assert.Equal("Baker", ann.LastName)
        Assert.Equal(New Date(1980, 4, 12), ann.DateOfBirth)
        Assert.True(ann.Active)
        ' the masked phone_2 is skipped
        Dim phones As List(Of Scheduler.PhoneNumberStruct) = Items(Of Scheduler.PhoneNumberStruct)(ann.PhoneNumbers)
        Assert.Equal({"Phone1", "Cell"}, phones.Select(Function(p) p.PhoneType))
        Assert.Equal("(555) 201-0001", phones(0).PhoneNumber)
        Assert.Equal("12", phones(0).PhoneExt)
        Assert.Equal("ann@example.com", Items(Of Scheduler.EmailAddressStruct)(ann.EmailAddresses).Single().EmailAddress)

        ' Passing 1 leaves out patient 1, so the id is an exclusive lower bound, and the reused
        ' list again holds only the new results.
        Assert.Equal(0, New Scheduler().GetPatients(1, list))
        Dim bob As Scheduler.PatientDataStruct = Items(Of Scheduler.PatientDataStruct)(list).Single()
        Assert.Equal(2, bob.PatientId)
        Assert.False(bob.Active)
        ' A patient with no phone or email gets empty lists rather than Nothing, since
        ' Assert.Empty fails on Nothing.
        Assert.Empty(bob.PhoneNumbers)
        Assert.Empty(bob.EmailAddresses)
    End Sub

    <Fact>
    Public Sub Appointments_AfterTheGivenId_TakeOfficeDurationAndStatus()
        Dim list As New ArrayList

        Assert.Equal(0, New Scheduler().GetAppointments(0, list))

        Dim first As Scheduler.AppointmentDataStruct = Items(Of Scheduler.AppointmentDataStruct)(list).Single(Function(a) a.AppointmentId = 1)
        ' Assert.Equal on sequences checks order, so appointments must come back in ascending id.
        Assert.Equal({1, 2, 3, 4}, AppointmentIds(list))
        Assert.Equal(1, first.OfficeId)
        Assert.Equal(45, first.Duration)
        Assert.Equal(New Date(2026, 3, 2, 9, 0, 0), first.StartDateTime)
        Assert.Equal(New Date(2026, 2, 1, 10, 0, 0), first.CreateDate)
        Dim third As Scheduler.AppointmentDataStruct = Items(Of Scheduler.AppointmentDataStruct)(list).Single(Function(a) a.AppointmentId = 3)
        Assert.Equal(2, third.OfficeId)
        Assert.Equal(Scheduler.AppointmentStatus.None, third.Status)

        ' With id 2 only appointments 3 and 4 remain, because the bound is exclusive, as it is for
        ' patients.
        Assert.Equal(0, New Scheduler().GetAppointments(2, list))
        Assert.Equal({3, 4}, AppointmentIds(list))
    End Sub

    <Fact>
    Public Sub Appointments_InDateRange_IncludeTheEndDay()
        Dim list As New ArrayList

        ' The end carries a time of 08:00 and both 1 and 2 are expected, which by the test's name
        ' means the whole end day counts.
        Assert.Equal(0, New Scheduler().GetAppointments(New Date(2026, 3, 2), New Date(2026, 3, 3, 8, 0, 0), list))

        Assert.Equal({1, 2}, AppointmentIds(list))
    End Sub

    <Fact>
    Public Sub UpdatedAppointments_IncludeRemovedOnesAsRemoved()
        Dim list As New ArrayList

        ' Removed appointments come back in the same list as the others, their status set to
        ' Removed whatever their row says; appointments 1 and 6 must not appear at all.
        Assert.Equal(0, New Scheduler().GetUpdatedAppointments(New Date(2026, 2, 4), list))

        Dim found As List(Of Scheduler.AppointmentDataStruct) = Items(Of Scheduler.AppointmentDataStruct)(list)
        Assert.Equal(Scheduler.AppointmentStatus.Arrived, found.Single(Function(a) a.AppointmentId = 2).Status)
        ' appointments_removed row 5 has status Confirmed, and is reported Removed
        Assert.Equal(Scheduler.AppointmentStatus.Removed, found.Single(Function(a) a.AppointmentId = 5).Status)
        Assert.DoesNotContain(1, AppointmentIds(list))
        Assert.DoesNotContain(6, AppointmentIds(list))
    End Sub

    <Fact>
    Public Sub Offices_AfterTheGivenId()
        Dim list As New ArrayList

        Assert.Equal(0, New Scheduler().GetOffices(1, list))

        Dim office As Scheduler.OfficeDataStruct = Items(Of Scheduler.OfficeDataStruct)(list).Single()
        Assert.Equal(2, office.OfficeId)
        Assert.Equal("South", office.OfficeName)
        Assert.Equal("62704", office.Zip)
        Assert.Equal("(555) 100-0003", office.Phone2)
    End Sub

    <Fact>
    Public Sub Providers_AfterTheGivenId()
        Dim list As New ArrayList

        Assert.Equal(0, New Scheduler().GetProviders(1, list))

        Dim provider As Scheduler.ProviderDataStruct = Items(Of Scheduler.ProviderDataStruct)(list).Single()
        Assert.Equal(2, provider.ProviderId)
        Assert.Equal("Evans", provider.LastName)
        Assert.Equal("(555) 400-0002", provider.Phone1)
    End Sub

    <Fact>
    Public Sub UpdateTask_InsertsANewExternalId_AndUpdatesAKnownOne()
        Dim host As New Scheduler()

        ' External id 500 is unknown and so is inserted; 102 already exists and is updated in
        ' place.
        Assert.Equal(0, host.UpdateTask(500, "call", "Call", 3, "Ring", "patient_id", "2", Scheduler.TaskStatus.Pending))
        Assert.Equal(0, host.UpdateTask(102, "visit", "Visit", 5, "Booked", "appointment_id", "9", Scheduler.TaskStatus.Completed))

        ' the new task_id is the max (7) plus one
        Assert.Equal(8L, _db.Query("select task_id from scheduler_tasks where external_task_id=500"))
        Assert.Equal("Pending", _db.Query("select status from scheduler_tasks where external_task_id=500"))
        ' A count of 1 shows that the second call changed the existing row instead of adding
        ' another.
        Assert.Equal(1L, _db.Query("select count(*) from scheduler_tasks where external_task_id=102"))
        Assert.Equal("Booked", _db.Query("select task_message from scheduler_tasks where external_task_id=102"))
        Assert.Equal("Completed", _db.Query("select status from scheduler_tasks where external_task_id=102"))
        ' task_dt keeps its stored value while update_dt moves to today, so an update changes only
        ' the latter date.
        Assert.Equal(New Date(2025, 12, 1, 8, 0, 0), _db.Query("select task_dt from scheduler_tasks where external_task_id=102"))
        Assert.True(_db.Query("select update_dt from scheduler_tasks where external_task_id=102") >= Date.Today)
    End Sub

    <Fact>
    Public Sub Tasks_ByUpdateDateIncludingTheEndDay_AndStatus()
        Dim list As New ArrayList

        ' TaskStatus.None applies no status filter and returns both tasks updated in the range;
        ' Pending narrows the result to one, and the reused list holds only that one.
        Assert.Equal(0, New Scheduler().GetTasks(New Date(2026, 2, 1), New Date(2026, 2, 10), Scheduler.TaskStatus.None, list))
        Assert.Equal({100, 101}, Items(Of Scheduler.TaskStruct)(list).Select(Function(t) t.ExternalTaskId))

        Assert.Equal(0, New Scheduler().GetTasks(New Date(2026, 2, 1), New Date(2026, 2, 10), Scheduler.TaskStatus.Pending, list))
        Dim task As Scheduler.TaskStruct = Items(Of Scheduler.TaskStruct)(list).Single()
        Assert.Equal(1, task.TaskId)
        Assert.Equal("Call Ann", task.Message)
        Assert.Equal("1", task.TaskDataValue)
        Assert.Equal(Scheduler.TaskStatus.Pending, task.Status)
    End Sub

    <Fact>
    Public Sub UpdateAppointmentStatus_SetsConfirmedForConfirmedAndRescheduled_AndMovesUpdateDt()
        Dim host As New Scheduler()

        Assert.Equal(0, host.UpdateAppointmentStatus(4, Scheduler.AppointmentStatus.Confirmed))
        ' Confirmed is stored as c and Rescheduled as r in the confirmed column.
        Assert.Equal("c", _db.Query("select confirmed from appointments where appointment_id=4"))
        Assert.True(_db.Query("select update_dt from appointments where appointment_id=4") >= Date.Today)

        Assert.Equal(0, host.UpdateAppointmentStatus(4, Scheduler.AppointmentStatus.Rescheduled))
        Assert.Equal("r", _db.Query("select confirmed from appointments where appointment_id=4"))

        ' other statuses leave confirmed as it is
        Assert.Equal(0, host.UpdateAppointmentStatus(4, Scheduler.AppointmentStatus.Arrived))
        Assert.Equal("r", _db.Query("select confirmed from appointments where appointment_id=4"))
    End Sub

    <Fact>
    Public Sub NoServer_Gives1_AndThrowsInDebugMode()
        ' The shared config is pointed at a free port with nothing listening, so every database
        ' call fails to connect; the Finally restores the fixture's port for the other tests.
        StandInFixture.WriteConfig(StandInFixture.FreePort())
        Try
            Dim quiet As New Scheduler(False)
            ' Without debug mode, failures come back as Nothing or as return code 1 instead of
            ' exceptions.
            Assert.Null(quiet.GetClientAccessKeyID())
            Assert.Equal(1, quiet.GetOffices(0, New ArrayList))
            ' an id below 1 returns 0 without touching the database
            Assert.Equal(0, quiet.UpdateAppointmentStatus(0, Scheduler.AppointmentStatus.Confirmed))

            ' With debug mode the constructor itself throws; Assert.Throws(Of Exception) requires
            ' exactly Exception, not a subclass.
            Assert.Throws(Of Exception)(Function() New Scheduler(True))
        Finally
            StandInFixture.WriteConfig(_db.Port)
        End Try
    End Sub

    <Fact>
    Public Sub NoConfig_Gives1_AndThrowsInDebugMode()
        ' Even without the config file, the scheduler in quiet mode still constructs and its calls
        ' return 1.
        File.Delete(StandInFixture.ConfigFile)
        Try
            Assert.Equal(1, New Scheduler().GetProviders(0, New ArrayList))
            Assert.Throws(Of Exception)(Function() New Scheduler(True))
        Finally
            StandInFixture.WriteConfig(_db.Port)
        End Try
    End Sub

    <Fact>
    Public Sub Config_IsCopiedFromTheInstallFolderNamedInTheRegistry()
        ' An install folder is built holding AppStart.config, which names the Host subfolder, plus
        ' a copy of the config there; then the config beside the tests is removed.
        Dim install As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(install, "Host"))
        File.WriteAllText(Path.Combine(install, "AppStart.config"), "<AppStart><AppFolderName>Host</AppFolderName></AppStart>")
        File.Copy(StandInFixture.ConfigFile, Path.Combine(install, "Host", "privivo.exe.config"))
        File.Delete(StandInFixture.ConfigFile)
        ' Writing under HKEY_LOCAL_MACHINE needs administrator rights, so this test fails when run
        ' without them.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Melralin Solutions")
            key.SetValue("Location", install)
        End Using
        Try
            Dim host As New Scheduler()

            Assert.Equal("key-1", host.GetClientAccessKeyID())
            ' The constructor copied the config back beside the executable and read the keys
            ' through it.
            Assert.True(File.Exists(StandInFixture.ConfigFile))
        Finally
            ' The registry key, the temporary folder and the config are all restored so that later
            ' tests reach the fixture's server.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Melralin Solutions")
            Directory.Delete(install, True)
            StandInFixture.WriteConfig(_db.Port)
        End Try
    End Sub

End Class
