''' <summary>
''' Checks how the program starts. The shared window opens connected to the company database, and a
''' separate copy run under mono with an unreachable server reports the error and exits without a
''' window. Joining the Program collection keeps it from running beside tests using the same window.
''' </summary>
<Collection("Program")>
Public Class Start_Test

    <Fact>
    Public Sub Okno_Otwiera_Sie_Polaczone_Z_Baza_Firmy()
        Dim okno = Start()
        Assert.Equal("Import VAT z EPP", okno.Text)
        Assert.Equal({"Firma Demo", "Firma Druga"}, Na_UI(Function() okno.TSCB_Wielofirmowosc.Items.Cast(Of String).ToArray))
        Assert.Equal("Firma Demo", Na_UI(Function() okno.TSCB_Wielofirmowosc.Text))
        Assert.True(okno.demo)
        Assert.False(Na_UI(Function() okno.Button_Zapisz.Enabled))
    End Sub

    ''' <summary>
    ''' A copy of the program whose settings name a closed port of this machine: it tells the user
    ''' why and ends when the message is acknowledged, without opening its window.
    ''' </summary>
    <Fact>
    Public Sub Bez_Serwera_Program_Konczy_Sie_Zamiast_Otworzyc()
        Dim folder = Path.Combine(Path.GetTempPath(), "JKImportVATEPP_bez_serwera")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        For Each plik In {"JKImportVATEPP.exe", "JKImportVATEPP.exe.config", "JK_Bibliotekax_4.dll", "CDN.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, plik), Path.Combine(folder, plik))
        Next
        ' Port 0 lets the system pick a free port; stopping the listener leaves it closed, so the
        ' copy's connection is refused.
        Dim wolny As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        wolny.Start()
        Dim port = CType(wolny.LocalEndpoint, Net.IPEndPoint).Port
        wolny.Stop()
        Dim config = Path.Combine(folder, "JKImportVATEPP.exe.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("127.0.0.1,14330", "127.0.0.1," & port))

        Using program = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(folder, "JKImportVATEPP.exe") & """") With {.UseShellExecute = False})
            ' The user reads the message and presses Enter.
            Using uzytkownik = Process.Start(New ProcessStartInfo("bash", "-c 'w=$(xdotool search --sync --name ""^B.*czenia$"" | head -1); xdotool windowfocus --sync $w key Return'") With {.UseShellExecute = False})
                ' xdotool waits for a window whose title matches the pattern and presses Return in
                ' it, standing in for the user.
                Assert.True(uzytkownik.WaitForExit(120000))
            End Using
            Assert.True(program.WaitForExit(30000))
            Assert.Equal(0, program.ExitCode)
        End Using
        ' Single requires exactly one log file, and that file must name the database and the
        ' closed port.
        Assert.Contains("Błąd połączenia z bazą CDN_Firma_Demo na serwerze 127.0.0.1," & port, File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "LOG")).Single))
    End Sub

End Class
