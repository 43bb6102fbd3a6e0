''' <summary>
''' Drives frmEntrada end to end against real SQLite files: CrearBase builds a fresh pagos.mcr from
''' muestra.sql plus extra SQL, Abrir shows the form and clicks PictureBox1 to load it, and Pulsar
''' answers the modal dialogs that clicks open. Every message-box text lands in avisos, which starts
''' empty for each test because xUnit creates a new instance per fact. Results are read back from
''' ListView1 columns, where column 25 holds the per-field error codes, and from the .txt and .log
''' files written beside the database.
''' </summary>
Public Class frmEntradaTests
    ''' <summary>
    ''' Twenty-three zero characters: the code string of a row where no field has an error.
    ''' </summary>
    Private Const Cero As String = "00000000000000000000000"
    Private avisos As New List(Of String)

    ' Makes pagos.mcr in a new folder from the sample script and any extra SQL.
    Private Function CrearBase(ByVal extra As String) As String
        ' A new folder per call keeps each database and its .txt, .log and .tmp siblings apart
        ' from other runs.
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Dim fichero As String = Path.Combine(carpeta, "pagos.mcr")
        Using cn As New SqliteConnection("Data Source=" & fichero)
            cn.Open()
            ' The extra SQL is appended, so it runs after the sample script in the same batch and
            ' can delete or add rows.
            Using cmd As New SqliteCommand(File.ReadAllText("muestra.sql") & extra, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return fichero
    End Function

    ' Clicks a control while a timer answers each modal window: the file dialog gets the file
    ' name (Nothing cancels it) and a message box is closed once its text is kept in avisos.
    Private Sub Pulsar(ByVal control As Control, ByVal fichero As String)
        ' The timer ticks on the UI thread inside the modal dialog's message loop, which is why it
        ' can answer dialogs that block OnClick.
        Using reloj As New Timer() With {.Interval = 100}
            AddHandler reloj.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms
                        If Not f.Modal Then Continue For
                        ' A ComboBox as the active control marks the file dialog; anything else is
                        ' treated as a message box.
                        If TypeOf f.ActiveControl Is ComboBox And fichero IsNot Nothing Then
                            f.ActiveControl.Text = fichero
                            CType(f.AcceptButton, Button).PerformClick()
                        ElseIf TypeOf f.ActiveControl Is ComboBox Then
                            CType(f.CancelButton, Button).PerformClick()
                        Else
                            ' The message-box text is taken from its non-public msgbox_text field.
                            avisos.Add(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                            f.Close()
                        End If
                        ' Only one modal form is answered per tick.
                        Exit For
                    Next
                End Sub
            reloj.Start()
            ' OnClick is protected, so it is invoked by reflection; it returns only after every
            ' dialog it opened has been closed.
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, New Object() {EventArgs.Empty})
        End Using
    End Sub

    Private Function Abrir(ByVal fichero As String) As frmEntrada
        Dim frm As New frmEntrada()
        frm.Show()
        ' Passing Nothing cancels the file dialog.
        Pulsar(frm.PictureBox1, fichero)
        Return frm
    End Function

    Private Function Filas(ByVal frm As frmEntrada) As ListView.ListViewItemCollection
        Return CType(frm.Controls("ListView1"), ListView).Items
    End Function

    <Fact>
    Public Sub Abrir_LlenaLaRejillaConCadaBeneficiarioYSusCuentas()
        Using frm As frmEntrada = Abrir(CrearBase(""))
            Dim rejilla = Filas(frm)
            Assert.Equal(5, rejilla.Count)
            Assert.Equal("BEN001", Trim(rejilla(0).SubItems(2).Text))
            Assert.Equal("FRANCIA", Trim(rejilla(0).SubItems(8).Text))
            Assert.Equal(Color.Green, rejilla(0).SubItems(1).BackColor)
            Dim holandes = rejilla(3)
            Assert.Equal(Color.Red, holandes.SubItems(1).BackColor)
            Assert.Equal(Color.Yellow, holandes.SubItems(2).BackColor)
            Assert.Equal("DE91100000000123456789", Trim(holandes.SubItems(10).Text))
            Assert.Equal("ABNANL2A", Trim(holandes.SubItems(11).Text))
            Assert.Equal("ES9121000418450200051332", Trim(holandes.SubItems(14).Text))
            Assert.Equal(Color.Yellow, holandes.SubItems(15).BackColor)
            Assert.Equal("", holandes.SubItems(18).Text)
            ' Positions follow the codes listed in ControlDatos_MarcaCadaCampoErroneoConSuCodigo:
            ' 1 is missing reference, 6 is postcode code 2 (short), 7 is account 1 code 2, 8 is
            ' account 2 code 1 and 12 is SWIFT 2 code 1.
            Assert.Equal("10000221000100000000000", holandes.SubItems(25).Text)
        End Using
        ' With no accounts at all, every beneficiary is still shown, each with code 3: no account.
        Using frm As frmEntrada = Abrir(CrearBase("DELETE FROM Cuentas_Beneficiario;"))
            Assert.Equal(5, Filas(frm).Count)
            Assert.All(Filas(frm).Cast(Of ListViewItem), Sub(f) Assert.Equal("3", Mid(f.SubItems(25).Text, 7, 1)))
        End Using
        ' An empty database shows an empty grid.
        Using frm As frmEntrada = Abrir(CrearBase("DELETE FROM Cuentas_Beneficiario; DELETE FROM Beneficiarios;"))
            Assert.Equal(0, Filas(frm).Count)
            Assert.Empty(avisos)
        End Using
    End Sub

    <Fact>
    Public Sub Exportar_EscribeLasFilasBuenasEnElTxtYLasMalasConSusErroresEnElLog()
        Dim fichero As String = CrearBase("")
        Using frm As frmEntrada = Abrir(fichero)
            Pulsar(frm.Controls("Button1"), Nothing)
        End Using
        Dim txt As String() = File.ReadAllLines(Path.ChangeExtension(fichero, "txt"))
        Assert.StartsWith("Referencia   Nombre de beneficiario", txt(0))
        ' Two leading lines, then the three error-free beneficiaries; the two rows with errors
        ' appear only in the log.
        Assert.Equal(5, txt.Length)
        Assert.Equal("BEN001       COMPAGNIE GENERALE DES EAUX DE PARIS SAS 10 RUE DE RIVOLI", Left(txt(2), 70))
        Assert.Equal("FR" & Space(11) & "FR7630006000011234567890189        BNPAFRPPXXX", Mid(txt(2), 250, 59))
        Assert.All(txt.Skip(2), Sub(l) Assert.Equal(821, l.Length))
        Assert.StartsWith("BEN003 ", txt(4))
        Dim log As String() = File.ReadAllLines(Path.ChangeExtension(fichero, "log"))
        ' After two leading lines, each bad row is headed by its name when it lacks a reference,
        ' or by its reference when it lacks a name, followed by one line per error.
        Assert.Equal(New String() {"HOLLANDSE HANDEL BV", "Error BENEFICIARIO SIN REFERENCIA", "Error en CODIGO POSTAL",
                                   "Error en NUMERO DE CUENTA 1", "Error en NUMERO DE CUENTA 2", "Error en CODIGO SWIFT 2",
                                   "BEN005", "Error BENEFICIARIO SIN NOMBRE", "Error en CODIGO POSTAL",
                                   "Error en NUMERO DE CUENTA 1"}, log.Skip(2).Select(Function(l) Trim(Left(l, 40))))
        Assert.Equal("Proceso terminado - FICHERO CREADO = " & Path.ChangeExtension(fichero, "txt"), avisos.Single())
        ' A log that cannot be written (here a folder) is reported, and the .txt is closed again.
        File.Delete(Path.ChangeExtension(fichero, "log"))
        Directory.CreateDirectory(Path.ChangeExtension(fichero, "log"))
        Using frm As frmEntrada = Abrir(fichero)
            Pulsar(frm.Controls("Button1"), Nothing)
            Directory.Delete(Path.ChangeExtension(fichero, "log"))
            Pulsar(frm.Controls("Button1"), Nothing)
        End Using
        ' avisos(0) comes from the first export and avisos(1) from the run blocked by the folder;
        ' the third export, after the folder is removed, rewrites the .txt, which again has 5
        ' lines.
        Assert.Equal("Error al abrir el fichero " & Path.ChangeExtension(fichero, "log"), avisos(1))
        Assert.Equal(5, File.ReadAllLines(Path.ChangeExtension(fichero, "txt")).Length)
    End Sub

    <Fact>
    Public Sub ControlDatos_MarcaCadaCampoErroneoConSuCodigo()
        Dim fichero As String = CrearBase(
            "INSERT INTO Beneficiarios VALUES (6, 'BEN006', 'RHONE', NULL, 'LYONNAISE SA', 'QUAI 1', '00000', NULL, NULL, 'LYON', 'FR');" &
            "INSERT INTO Cuentas_Beneficiario VALUES (6, 6, 'FR7612345000011234567890111', 'BNPAFRPP', NULL, 'FR')," &
            " (7, 6, 'FR7612345000011234567890222', 'DEUTDEFF', NULL, 'FR'), (8, 6, 'ES7620770024003102575766', NULL, NULL, 'ES')," &
            " (9, 6, 'FR7612345000011234567890333', 'BNPAFRPP', NULL, 'FR');")
        Using frm As frmEntrada = Abrir(fichero)
            Dim rejilla = Filas(frm)
            ' 1 no reference, 2 no name, 6 postcode: 1 not numeric, 2 short, 3 all zeros; 7-10
            ' accounts: 1 Spanish, 2 country differs for a euro country, 3 none at all; 11-14 SWIFT:
            ' 1 shorter than six, 2 country differs. The non-euro US account passes.
            Assert.Equal(New String() {Cero, Cero, Cero, "10000221000100000000000", "01000130000000000000000",
                                       "00000300100200000000000"}, rejilla.Cast(Of ListViewItem).Select(Function(f) f.SubItems(25).Text))
            Assert.Equal("COMPAGNIE GENERALE DES EAUX DE PARIS SAS", rejilla(0).SubItems(3).Text)
            ' The postcode is shown with its trailing space.
            Assert.Equal("1011 ", rejilla(3).SubItems(7).Text)
        End Using
    End Sub

    <Fact>
    Public Sub Abrir_UnDialogoCanceladoUnFicheroQueNoEsBaseDeDatosOUnTemporalQueNoSeAbreNoCarganNada()
        ' Cancelling the dialog loads nothing and raises no message.
        Using frm As frmEntrada = Abrir(Nothing)
            Assert.Equal(0, Filas(frm).Count)
            Assert.Empty(avisos)
        End Using
        Dim fichero As String = CrearBase("")
        ' Overwriting the file with plain text leaves a path that exists but is not a SQLite
        ' database.
        File.WriteAllText(fichero, "esto no es una base de datos")
        Using frm As frmEntrada = Abrir(fichero)
            Assert.Equal(0, Filas(frm).Count)
            Assert.StartsWith("Error", avisos.Single())
        End Using
        ' A temp file that cannot be written (here a folder) is reported and loads nothing.
        fichero = CrearBase("")
        ' A folder occupying the .tmp path keeps the temporary file from being created.
        Directory.CreateDirectory(Path.ChangeExtension(fichero, "tmp"))
        Using frm As frmEntrada = Abrir(fichero)
            Assert.Equal(0, Filas(frm).Count)
            Assert.Equal("Error al abrir el fichero " & Path.ChangeExtension(fichero, "tmp"), avisos.Last())
        End Using
    End Sub
End Class
