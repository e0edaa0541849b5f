''' <summary>The program's own dot-commands, with the dial-up stand-ins of stubs/ on PATH.</summary>
Public Class CommandTests
    Private Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))

    ''' <summary>
    ''' A shared constructor runs once per process, so PATH gains the stubs folder only once however
    ''' many tests run.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("PATH", Stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>A phone book of the test's own, as the RAS_PHONEBOOK setting names it.</summary>
    Private Shared Sub PhoneBook(ParamArray entries As String())
        ' A fresh directory per call keeps one test's phone book out of the next test's sight.
        Dim book As String = Path.Combine(NewDir(), "rasphone.pbk")
        ' Each entry becomes a section header plus one MEDIA line. With no entries the file is
        ' empty, which ListsThePhoneBook uses for its "no connections" case.
        File.WriteAllLines(book, entries.Select(Function(e) "[" & e & "]" & vbLf & "MEDIA=rastapi"))
        Environment.SetEnvironmentVariable("RAS_PHONEBOOK", book)
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from these three entries.
    ''' Two of them contain "Internet", which the ambiguity checks rely on.
    ''' </summary>
    Public Sub New()
        PhoneBook("Mobile Internet", "Home Internet", "Office VPN")
    End Sub

    ''' <summary>
    ''' Clearing the buffer first means the returned text belongs to this command alone. With
    ''' childSays, it waits up to 15 s for output from the started process, which arrives
    ''' asynchronously.
    ''' </summary>
    Private Function Run(command As String, Optional childSays As String = Nothing) As String
        outTextBuffer = ""
        ParseInternalCommand(command)
        If childSays IsNot Nothing Then WaitFor(Function() outTextBuffer.Contains(childSays), 15)
        Return outTextBuffer
    End Function

    ''' <summary>A name that matches no single connection starts no child: none of its lines come.</summary>
    Private Sub RunsNothing(command As String)
        Run(command)
        ' Only a TimeoutException passes, so any "CMD:>" line within 1 s, meaning a child did
        ' start, fails the test.
        Assert.Throws(Of TimeoutException)(Sub() WaitFor(Function() outTextBuffer.Contains("CMD:>"), 1))
    End Sub

    <Fact>
    Public Sub PacksAndUnpacksSevenBitText()
        ' Ten 7-bit characters make 70 bits, which pad to 9 bytes, so 18 hex digits. The first
        ' byte is 0x68 ('h') with the low bit of 'e' at bit 7: E8.
        Assert.Contains("Encode PDU:" & vbCrLf & "E8329BFD4697D9EC37" & vbCrLf, Run(".PDUE hellohello"))
        Assert.Contains("Decode PDU:" & vbCrLf & "hellohello" & vbCrLf, Run(".PDUD E8329BFD4697D9EC37"))
        ' No text, or more than one space before the hex digits.
        Assert.Contains("Encode PDU:" & vbCrLf & vbCrLf, Run(".PDUE"))
        ' Extra spaces before the argument are tolerated.
        Assert.Contains("Decode PDU:" & vbCrLf & "hellohello" & vbCrLf, Run(".PDUD  E8329BFD4697D9EC37"))
    End Sub

    <Fact>
    Public Sub DescribesRasErrors()
        Assert.Contains("The description for RAS error #623 is:" & vbCrLf & "No phone book entry was found for this connection.", Run(".E 623"))
        Assert.Contains("Ошибка. Команда декодирования RAS-ошибок требует положительный числовой аргумент", Run(".E"))
        Assert.Contains("Вызов RasGetErrorString() для кода5 вернул ошибку", Run(".E 5"))
    End Sub

    <Fact>
    Public Sub Pings()
        ' The test waits for the ping's summary line, which comes from the child process after Run
        ' first returns.
        Assert.Contains("Call Ping:", Run(".P localhost", "CMD:> 4 packets transmitted, 4 received"))
        ' An argument containing a pipe is refused before any ping starts. The next line reads the
        ' refusal that Run left in outTextBuffer.
        Assert.DoesNotContain("Call Ping:", Run(".P a|b"))
        Assert.Contains("Невозможно выполнить команду PING с таким аргументом", outTextBuffer)
    End Sub

    <Fact>
    Public Sub ListsThePhoneBook()
        ' Entries are numbered from 1 in the order the phone book holds them.
        Assert.Contains("1. Mobile Internet" & vbCrLf & "2. Home Internet" & vbCrLf & "3. Office VPN" & vbCrLf, Run(".CL"))
        PhoneBook()
        Assert.Contains("Нет RAS-соединений", Run(".CL"))
    End Sub

    <Fact>
    Public Sub DialsListsAndDrops()
        Assert.Contains("определено подключение «Mobile Internet»", Run(".DIAL mob", "CMD:> Successfully connected to Mobile Internet."))
        Run(".DIAL vpn", "CMD:> Successfully connected to Office VPN.")
        ' Both dialled connections are listed, in the order they were dialled.
        Assert.Contains("CMD:> Mobile Internet" & vbCrLf & "CMD:> Office VPN", Run(".RAS?", "completed"))
        ' A partial, case-insensitive name drops only the matching connection. With no argument,
        ' .DROP drops them all.
        Run(".DROP mobile", "completed")
        Assert.DoesNotContain("CMD:> Mobile Internet", Run(".RAS?", "completed"))
        Assert.Contains("Выполняем дроп ВСЕХ активных соединений", Run(".DROP", "completed"))
        Assert.Contains("CMD:> No connections", Run(".RAS?", "completed"))
        Assert.Contains("о наличии активного соединения используйте команду .RAS?", Run(".DIAL"))
        ' "xyz" matches no entry and "internet" matches two, so neither starts a child.
        RunsNothing(".DIAL xyz")
        RunsNothing(".DROP internet")
    End Sub

    <Fact>
    Public Sub DialsAndShowsEntriesThroughRasphone()
        Run(".GDIAL home", "CMD:> Successfully connected to Home Internet.")
        Assert.Contains("CMD:> [Office VPN]" & vbCrLf & "CMD:> MEDIA=rastapi", Run(".GEDIT office", "MEDIA"))
        Assert.Contains("Для запуска подключения нужно указывать его имя", Run(".GDIAL"))
        Assert.Contains("Для редактирования свойств подключения нужно указывать его имя", Run(".GEDIT"))
        RunsNothing(".GDIAL internet")
        RunsNothing(".GEDIT xyz")
    End Sub

    <Fact>
    Public Sub ExplainsTheSyntaxOfAnUnknownCommand()
        Assert.Contains("Команда терминала не определена или ошибочна." & vbCrLf & "Синтаксис:", Run(".X"))
    End Sub

    <Fact>
    Public Sub FindsAConnectionByAUniquePartOfItsName()
        outTextBuffer = ""
        ' Matching ignores case. An ambiguous or unmatched part gives Nothing and writes its
        ' reason to outTextBuffer; the ambiguity message reports the count.
        Assert.Equal("Mobile Internet", GetConnectionBySubstring("MOB"))
        Assert.Null(GetConnectionBySubstring("internet"))
        Assert.Contains("не является уникальным идентификатором, совпадений:2", outTextBuffer)
        Assert.Null(GetConnectionBySubstring("xyz"))
        Assert.Contains("Нет RAS-соединения, имя которого содержит подстроку«xyz»", outTextBuffer)
    End Sub

    <Fact>
    Public Sub ReadsAsManyEntriesAsThePhoneBookHolds()
        Assert.Equal({"Mobile Internet", "Home Internet", "Office VPN"}, GetRasEntries())
        PhoneBook("Only")
        ' The result is sized to the phone book's entries, one to three here.
        Assert.Equal({"Only"}, GetRasEntries())
    End Sub
End Class
