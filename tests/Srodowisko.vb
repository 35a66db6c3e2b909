Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets its own company database, log folder, XML folders and registry values, and a new
''' Form1 default instance; the program's windows live on one thread of their own.
''' </summary>
Public Module Srodowisko

    ''' <summary>
    ''' Root of the current test's environment, set by Nowe_Srodowisko; Plik_Xml and Serwer_Api
    ''' build their paths from it, so Nowe_Srodowisko has to run first.
    ''' </summary>
    Public Folder As String
    ''' <summary>
    ''' Work for the window thread: W_Oknie adds actions and that thread runs them one at a time in
    ''' the order they were added.
    ''' </summary>
    Private ReadOnly Zadania As New BlockingCollection(Of Action)
    ''' <summary>
    ''' Started on the first W_Oknie call and kept for the rest of the run, so all actions passed to
    ''' W_Oknie, across tests, run on this one thread.
    ''' </summary>
    Private Watek_Okien As Thread

    ''' <summary>
    ''' Blocks until the action has run on the window thread, and rethrows its exception on the
    ''' caller with the original stack trace; it must not be called from inside a queued action,
    ''' because the window thread would then wait for itself.
    ''' </summary>
    Public Sub W_Oknie(zadanie As Action)
        If Watek_Okien Is Nothing Then
            Watek_Okien = New Thread(Sub()
                                         For Each z As Action In Zadania.GetConsumingEnumerable
                                             z()
                                         Next
                                     End Sub) With {.IsBackground = True}
            ' Windows Forms needs a single-threaded apartment; IsBackground lets the process exit
            ' even though the consuming loop never ends.
            Watek_Okien.SetApartmentState(ApartmentState.STA)
            Watek_Okien.Start()
        End If
        Dim blad As ExceptionDispatchInfo = Nothing
        Using gotowe As New ManualResetEventSlim
            Zadania.Add(Sub()
                            Try
                                zadanie()
                            Catch ex As Exception
                                blad = ExceptionDispatchInfo.Capture(ex)
                            End Try
                            ' Set outside the Try, so the caller is released whether or not the
                            ' action throws.
                            gotowe.Set()
                        End Sub)
            gotowe.Wait()
        End Using
        If blad IsNot Nothing Then blad.Throw()
    End Sub

    ''' <summary>
    ''' A fresh environment; the program's parameters point at its XML folders and at a closed port
    ''' for the API.
    ''' </summary>
    Public Sub Nowe_Srodowisko()
        ' A GUID-named folder per call keeps each test's files apart from the others'.
        Folder = Path.Combine(Path.GetTempPath(), "testy_jk", Guid.NewGuid.ToString("N"))
        For Each podfolder As String In {"xml", "wczytane", "bledne", "log"}
            Directory.CreateDirectory(Path.Combine(Folder, podfolder))
        Next
        ' Environment variables are process-wide, so every later reader in this process sees the
        ' new folder.
        Environment.SetEnvironmentVariable("OPTIMA_BAZA", Path.Combine(Folder, "baza.xml"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Folder, "log"))
        ' Clears the program's saved parameters for this log name; False makes a missing key no
        ' error.
        Registry.CurrentUser.DeleteSubKeyTree("Software\JK_Bibliotekax_4\" & Path.GetFileNameWithoutExtension(Module_Form_Status.Plik_Logu), False)
        ' Assigning Nothing to a My.Forms default instance disposes it, so the next read of Okno
        ' creates a fresh Form1; this runs on the window thread because the old form belongs to
        ' it.
        W_Oknie(Sub() JK_OPT_Import_z_JALLAREN.My.MyProject.Forms.Form1 = Nothing)
        Ustaw("Ścieżka do folderu plików XML", Path.Combine(Folder, "xml"))
        Ustaw("Ścieżka do folderu plików XML wczytanych", Path.Combine(Folder, "wczytane"))
        Ustaw("Ścieżka do folderu plików XML błędnych", Path.Combine(Folder, "bledne"))
        ' Serwer_Api replaces this address when a test starts one.
        Ustaw("Adres serwera HTTP", "http://127.0.0.1:1/")
    End Sub

    Public Sub Ustaw(nazwa As String, wartosc As String)
        JK_Rejestry.Rejestr_Zapisz(nazwa, wartosc, False)
    End Sub

    ''' <summary>
    ''' Reading the default instance creates Form1 when it is Nothing, so the first read after
    ''' Nowe_Srodowisko belongs inside W_Oknie, where the form must live.
    ''' </summary>
    Public ReadOnly Property Okno As Form1
        Get
            Return JK_OPT_Import_z_JALLAREN.My.MyProject.Forms.Form1
        End Get
    End Property

    ''' <summary>
    ''' Starts the program as a user does: Form1 shown, its Load run.
    ''' </summary>
    Public Sub Uruchom()
        W_Oknie(Sub() Okno.Show())
    End Sub

    Public Sub Wykonaj_Teraz()
        ' PerformClick raises the button's Click as a user's click would, and does nothing while
        ' the button is disabled.
        W_Oknie(Sub() Okno.TSB_Wykonaj.PerformClick())
    End Sub

    Public Function Log() As String
        ' File.ReadAllText throws when the program has not written its log yet.
        Return File.ReadAllText(Module_Form_Status.Plik_Logu)
    End Function

    Public Function Wiersze(kolumny As String, tabela As String, Optional warunek As String = "") As DataRow()
        ' Select with no arguments returns all rows of the table as an array.
        Return Module_JK_Tabele.Tabela_Select(kolumny, tabela, warunek).Select
    End Function

    ''' <summary>
    ''' A document of the XML format: Dokument(501, "<DataOpe>...</DataOpe>", ...) with the usual
    ''' defaults for whatever is not given.
    ''' </summary>
    Public Function Dokument(id As Integer, ParamArray elementy() As String) As String
        ' Dokument(501, "<DataOpe>x</DataOpe>") keeps that DataOpe and appends every other
        ' default, NrDokumentu becoming "FZ/501"; a default counts as given only when its exact
        ' opening tag such as "<Waluta>" appears, so a tag with attributes still gets the default
        ' added.
        Dim domyslne As New Dictionary(Of String, String) From {
            {"TypDokumentu", "FZ"}, {"Rejestr_VAT", "ZAKUP"}, {"NrDokumentu", "FZ/" & id}, {"DataZap", "2026-12-03"},
            {"DataOpe", "2026-12-03"}, {"DataWys", "2026-12-03"}, {"Waluta", "PLN"}, {"FormaPlatnosci", "przelew"},
            {"Platnik", "<Akronim>ALFA</Akronim><NipE>5250000127</NipE><Nazwa1>Alfa Sp. z o.o.</Nazwa1>"},
            {"Pozycje", "<Pozycja><Cena>100.00</Cena><Vat>23.00</Vat><Stawka>23</Stawka></Pozycja>"}}
        Dim tekst As String = String.Join("", elementy)
        For Each para In domyslne
            If Not tekst.Contains("<" & para.Key & ">") Then tekst &= "<" & para.Key & ">" & para.Value & "</" & para.Key & ">"
        Next
        ' IdDokumentu comes first, then the given elements in order, then the missing defaults in
        ' dictionary order.
        Return "<Dokument><IdDokumentu>" & id & "</IdDokumentu>" & tekst & "</Dokument>"
    End Function

    Public Function Dokumenty(ParamArray lista() As String) As String
        Return "<Dokumenty>" & String.Join("", lista) & "</Dokumenty>"
    End Function

    Public Sub Plik_Xml(nazwa As String, tresc As String)
        File.WriteAllText(Path.Combine(Folder, "xml", nazwa), tresc)
    End Sub
End Module

''' <summary>
''' The document API stand-in, started on 127.0.0.1 with its own folder and stopped at Dispose; the
''' program's parameters point at it.
''' </summary>
Public Class Serwer_Api
    Implements IDisposable

    ''' <summary>
    ''' The field initializer runs before New, so Srodowisko.Folder must already point at the
    ''' current environment.
    ''' </summary>
    Public ReadOnly Folder_Api As String = Path.Combine(Srodowisko.Folder, "api")
    Private ReadOnly Proces As Process

    Public Sub New(klucz As String, tresc As String)
        Directory.CreateDirectory(Folder_Api)
        File.WriteAllText(Path.Combine(Folder_Api, "api.xml"), tresc)
        ' Port 0 makes the operating system pick a free port, which is read and released for the
        ' server to bind.
        Dim wolny As New TcpListener(Net.IPAddress.Loopback, 0)
        wolny.Start()
        Dim port As Integer = CType(wolny.LocalEndpoint, Net.IPEndPoint).Port
        wolny.Stop()
        Proces = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DokumentyApi.exe") & """ " & port & " " & klucz & " """ & Folder_Api & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reads one line of the server's output before pointing the program at it, so the
        ' constructor returns only after the server has printed something or closed its output.
        Proces.StandardOutput.ReadLine()
        Srodowisko.Ustaw("Adres serwera HTTP", "http://127.0.0.1:" & port & "/api/")
        Srodowisko.Ustaw("ApiKey", klucz)
    End Sub

    Public Function Raporty() As String()
        Dim plik As String = Path.Combine(Folder_Api, "raporty.txt")
        ' A missing report file gives an empty array, not an error.
        Return If(File.Exists(plik), File.ReadAllLines(plik), {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Proces.Kill()
        ' Waiting for the exit makes sure the process has ended before the next test starts its
        ' own.
        Proces.WaitForExit()
    End Sub
End Class

Public Module Czekanie
    ''' <summary>
    ''' Lets the windows' messages (timers among them) run until the condition holds or time is up.
    ''' </summary>
    Public Function Czekaj(warunek As Func(Of Boolean), sekundy As Integer) As Boolean
        Dim koniec As Date = Now.AddSeconds(sekundy)
        ' The condition is checked before each pass, so one that already holds returns at once
        ' without pumping messages.
        Do Until warunek() OrElse Now > koniec
            ' DoEvents processes only the calling thread's messages, so this must run on the
            ' thread that owns the windows, for example inside W_Oknie.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' Evaluated once more, so the result tells whether the condition holds now rather than why
        ' the loop ended.
        Return warunek()
    End Function
End Module
