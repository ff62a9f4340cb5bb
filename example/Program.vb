''' <summary>
''' Does the host's part: with the host's config beside this executable, creates
''' SchedulerInterface, runs one call per command and prints the return code and each item.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        ' --debug may appear anywhere; it is removed so that the command and its arguments keep
        ' fixed positions in a, e.g. "appointments --debug 3" gives a = {"appointments", "3"}.
        Dim debugMode As Boolean = args.Contains("--debug")
        Dim a As String() = args.Where(Function(arg) arg <> "--debug").ToArray()
        If a.Length = 0 Then
            Console.Error.WriteLine("commands: keys | patients ID | appointments ID | appointments START END | " & _
                                    "updated DATETIME | offices ID | providers ID | " & _
                                    "task EXTERNALID TYPEKEY TYPENAME PRIORITY MESSAGE DATAKEY DATAVALUE STATUS | " & _
                                    "tasks START END STATUS | status APPOINTMENTID STATUS  [--debug]")
            ' Exit code 2 marks a usage error here; the library's own codes, 0 or 1 in the tests,
            ' are passed through at the end.
            Return 2
        End If

        ' With --debug the constructor throws when the config or database cannot be used, as the
        ' tests expect, and nothing here catches it.
        Dim scheduler As New Scheduler(debugMode)
        Dim items As New ArrayList
        Dim retCode As Integer
        Select Case a(0)
            Case "keys"
                Console.WriteLine("ClientAccessKeyId = " & scheduler.GetClientAccessKeyID())
                Console.WriteLine("ClientSecretKey = " & scheduler.GetClientSecretKey())
                Return 0
            Case "patients"
                retCode = scheduler.GetPatients(CInt(a(1)), items)
            Case "appointments"
                ' Two arguments select the overload that takes a date range, and one argument
                ' selects the overload that lists appointments after the given id.
                If a.Length > 2 Then
                    retCode = scheduler.GetAppointments(ParseDate(a(1)), ParseDate(a(2)), items)
                Else
                    retCode = scheduler.GetAppointments(CInt(a(1)), items)
                End If
            Case "updated"
                retCode = scheduler.GetUpdatedAppointments(ParseDate(a(1)), items)
            Case "offices"
                retCode = scheduler.GetOffices(CInt(a(1)), items)
            Case "providers"
                retCode = scheduler.GetProviders(CInt(a(1)), items)
            Case "task"
                ' A missing argument throws IndexOutOfRangeException. Enum.Parse throws on a
                ' status name the enum does not define, e.g. pending instead of Pending, because
                ' the match is case-sensitive.
                retCode = scheduler.UpdateTask(CInt(a(1)), a(2), a(3), CInt(a(4)), a(5), a(6), a(7), _
                                               [Enum].Parse(GetType(Scheduler.TaskStatus), a(8)))
            Case "tasks"
                retCode = scheduler.GetTasks(ParseDate(a(1)), ParseDate(a(2)), _
                                             [Enum].Parse(GetType(Scheduler.TaskStatus), a(3)), items)
            Case "status"
                retCode = scheduler.UpdateAppointmentStatus(CInt(a(1)), _
                                                            [Enum].Parse(GetType(Scheduler.AppointmentStatus), a(2)))
            Case Else
                Console.Error.WriteLine("unknown command: " & a(0))
                Return 2
        End Select

        Console.WriteLine("return code = " & retCode)
        For i As Integer = 0 To items.Count - 1
            Console.WriteLine("[" & i & "]")
            Print(items(i), "  ")
        Next
        Return retCode
    End Function

    Private Function ParseDate(ByVal text As String) As Date
        ' Invariant culture makes a text such as 2026-03-02 09:00 parse the same on any machine.
        Return Date.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Sub Print(ByVal item As Object, ByVal prefix As String)
        ' GetFields gives only public fields, so values held in properties are not printed.
        For Each field As FieldInfo In item.GetType().GetFields()
            Dim value As Object = field.GetValue(item)
            If TypeOf value Is ArrayList Then
                Console.WriteLine(prefix & field.Name & " = " & value.Count & " item(s)")
                For i As Integer = 0 To value.Count - 1
                    ' Nested lists print with their path in the prefix: under a prefix of two
                    ' spaces, item 0 of PhoneNumbers prints as four spaces, then
                    ' PhoneNumbers[0].PhoneType = Cell.
                    Print(value(i), prefix & "  " & field.Name & "[" & i & "].")
                Next
            ElseIf TypeOf value Is Date Then
                Console.WriteLine(prefix & field.Name & " = " & CDate(value).ToString("yyyy-MM-dd HH:mm:ss"))
            Else
                Console.WriteLine(prefix & field.Name & " = " & Convert.ToString(value))
            End If
        Next
    End Sub

End Module
