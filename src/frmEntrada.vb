''' <summary>
''' Loads beneficiaries and their bank accounts from a Jet OLE DB database the user picks, checks
''' each beneficiary's data and shows the result in a grid. It then writes valid rows to a
''' fixed-width text file, and rejected rows with their error messages to a log. Picking the
''' database runs a chain of steps guarded by sflag. The chain connects, reads the countries table
''' into the tPai arrays, and writes one 320-character line per beneficiary, then per account, to a
''' temporary file, while TabLib collects one sort key per line. Sorting TabLib groups each
''' beneficiary's key with its accounts. cargarListView then walks the sorted keys, reads each
''' referenced line back by record number through tBenefi, and emits one grid row per beneficiary
''' after controlDatos has set the sLiBas error mask. Button1 reads the grid back by column index,
''' so it only works after a load has filled the grid.
''' </summary>
Public Class frmEntrada
    ''' <summary>
    ''' Fixed-length record used to read back one 322-byte line of the temporary file.
    ''' </summary>
    Public tmpBenefi As tBenefi
    Public sBenefi As String
    ''' <summary>
    ''' Opened once by ConectarBD and shared by every abrirTabla call; the click handler closes it
    ''' after the load.
    ''' </summary>
    Public dbConnection As System.Data.OleDb.OleDbConnection
    Public dbDataTable As System.Data.DataTable
    ''' <summary>
    ''' Replaced on every abrirTabla call, so it only holds the table opened last.
    ''' </summary>
    Public dbDataSet As System.Data.DataSet
    Public dbDataAdapter As System.Data.OleDb.OleDbDataAdapter
    Public ArchivoDatos As String
    Public Tabla1 As String = "[Beneficiarios]"
    Public Tabla2 As String = "[Cuentas_Beneficiario]"
    Public Tabla3 As String = "[Paises]"
    Public sSel0 As String = "SELECT * FROM "
    Public NombreBaseDatos As String
    ''' <summary>
    ''' Path built from the database name with the .ldb extension.
    ''' </summary>
    Public siAbierta As String
    ''' <summary>
    ''' The output, temporary and log paths are all derived from the database path in
    ''' PictureBox1_Click.
    ''' </summary>
    Public sFilOut As String
    Public sLinOut As String
    Public sFilTmp As String
    Public sLinTmp As String
    Public sFilLog As String
    ''' <summary>
    ''' Channel numbers handed out by FreeFile for the FileOpen calls.
    ''' </summary>
    Public nCanOut As Integer
    Public nCanTmp As Integer
    Public nCanLog As Integer
    Public CadenaConexion As String
    ''' <summary>
    ''' Stays True while each load step succeeds; any failing step sets it False and the later steps
    ''' are skipped. cargarListView also uses it as a first-entry marker.
    ''' </summary>
    Public sflag As Boolean
    ''' <summary>
    ''' One key per temporary-file line, laid out as "kkkkkk t nnnnnn": six-digit beneficiary key,
    ''' type 1 for a beneficiary or 2 for an account, and six-digit record number. Slot 0 is never
    ''' filled by the loaders, and unused slots stay empty.
    ''' </summary>
    Public TabLib(100000) As String
    ''' <summary>
    ''' Running count of lines written to the temporary file, so each value is also that line's
    ''' record number. cargarListView reuses it for the record it reads.
    ''' </summary>
    Public iConReg As Long
    Public iLee As Long = 0
    Public refe As String = ""
    ''' <summary>
    ''' 23-character error mask built by controlDatos; a "0" at a position means no error there.
    ''' </summary>
    Public sLiBas As String
    Public dDC As String
    Public refBen As String = ""
    Public nomb As String = ""
    Public domi As String = ""
    Public loca As String = ""
    Public prov As String = ""
    Public cpos As String = ""
    Public mail As String = ""
    Public pais As String = ""
    Public clav As String = ""
    Public swif As String = ""
    Public cuta As String = ""
    Public cpai As String = ""
    Public npai As String = ""
    Public xpai As String = ""
    Public upai As String = ""
    ''' <summary>
    ''' Slots 1 to 4 of cuen, ppai, abpa, swit and ueur hold up to four accounts of the beneficiary
    ''' being grouped; slot 0 is not used.
    ''' </summary>
    Public cuen(4) As String
    Public ppai(4) As String
    Public abpa(4) As String
    Public swit(4) As String
    Public ueur(4) As String
    ''' <summary>
    ''' Slots 1 to 300 of the three tPai arrays hold code, name and flag of each country row, filled
    ''' by cargarPaises and searched by nomPais.
    ''' </summary>
    Public tPai1(300) As String
    Public tPai2(300) As String
    Public tPai3(300) As String
    ''' <summary>
    ''' Picks the database and runs the whole load. The order matters: countries come first because
    ''' nomPais reads the tPai arrays. Beneficiaries come before accounts because that pass
    ''' truncates the temporary file and the accounts pass appends to it, continuing iConReg.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        CajaComunOpen.Title = "Abrir fichero a filtrar"
        CajaComunOpen.CheckFileExists = True
        CajaComunOpen.CheckPathExists = True
        CajaComunOpen.Filter = "Archivos de texto (*.mcr)|*.mcr|Todos los archivos (*.*)|*.*"
        CajaComunOpen.ShowDialog()
        NombreBaseDatos = CajaComunOpen.FileName
        tbEntrada.Text = NombreBaseDatos
        If Not Trim(NombreBaseDatos) = "" Then
            CadenaConexion = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & NombreBaseDatos & ";Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD"
            ' Drops the last three characters, the extension, so the other files sit beside the
            ' database: "C:\datos\banco.mcr" gives "C:\datos\banco.txt", ".tmp" and ".log".
            siAbierta = Mid(NombreBaseDatos, 1, Len(NombreBaseDatos) - 3) & "ldb"
            sFilOut = Mid(NombreBaseDatos, 1, Len(NombreBaseDatos) - 3) & "txt"
            sFilTmp = Mid(NombreBaseDatos, 1, Len(NombreBaseDatos) - 3) & "tmp"
            sFilLog = Mid(NombreBaseDatos, 1, Len(NombreBaseDatos) - 3) & "log"
            ' Record numbers must restart at 1 for a fresh temporary file, and keys from a
            ' previous database must not be sorted in with the new ones.
            iConReg = 0 : iLee = 0
            For iLee = 0 To 100000
                TabLib(iLee) = ""
            Next
            sflag = True
            ConectarBD()
            If sflag = True Then
                abrirTabla(Tabla3)
                If sflag = True Then
                    cargarPaises(Tabla3)
                    If sflag = True Then
                        abrirTabla(Tabla1)
                        If sflag = True Then
                            cargarBeneficiarios(Tabla1)
                            If sflag = True Then
                                abrirTabla(Tabla2)
                                If sflag = True Then
                                    cargarCuentas(Tabla2)
                                    If sflag = True Then
                                        ' Keys sort by beneficiary key, then type, then
                                        ' zero-padded record number: "000042 2 000007", "000042 1
                                        ' 000003" and "000017 1 000001" become "000017 1 000001",
                                        ' "000042 1 000003", "000042 2 000007", so each
                                        ' beneficiary line precedes its accounts. Empty slots sort
                                        ' to the front.
                                        System.Array.Sort(TabLib)
                                        cargarListView()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Every table has been read, so the connection is closed and the database released.
            If Not dbConnection Is Nothing Then dbConnection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Appends one line per account to the temporary file and one TabLib key per line. Columns
    ''' read: 1 beneficiary key, 2 account, 3 SWIFT, 5 country code.
    ''' </summary>
    Sub cargarCuentas(ByRef NombreTabla As String)
        Dim reg As System.Data.DataRow
        Dim tmpNum As String
        ' Append mode puts account lines after the beneficiary lines, and iConReg keeps counting
        ' from the beneficiary pass, so record n is still line n of the file.
        nCanTmp = FreeFile()
        If abrirFichero(nCanTmp, sFilTmp, OpenMode.Append) <> 0 Then
            MsgBox("Error al abrir el fichero " & sFilTmp)
            FileClose(nCanTmp)
        Else
            ' Starts at the last beneficiary's record number, for the sentinel of a table with no
            ' accounts.
            tmpNum = New String("0", 6 - Len(Trim(Str(iConReg)))) & Trim(Str(iConReg))
            Try
                For Each reg In dbDataSet.Tables(NombreTabla).Rows
                    If IsDBNull(reg.Item(2)) Then
                        cuta = ""
                    Else
                        cuta = reg.Item(2)
                    End If
                    If IsDBNull(reg.Item(1)) Then
                        clav = ""
                    Else
                        clav = reg.Item(1)
                    End If
                    If IsDBNull(reg.Item(3)) Then
                        swif = ""
                    Else
                        swif = reg.Item(3)
                    End If
                    If IsDBNull(reg.Item(5)) Then
                        pais = ""
                    Else
                        pais = reg.Item(5)
                    End If

                    iConReg = iConReg + 1
                    tmpNum = New String("0", 6 - Len(Trim(Str(iConReg)))) & Trim(Str(iConReg))
                    ' Zero-padding to six characters makes the key match the beneficiary's padded
                    ' key and sort as a string. A key longer than six characters gives a negative
                    ' count, which throws and ends the load through the Catch.
                    clav = New String("0", 6 - Len(clav)) & clav
                    cuta = cuta & Space(100)
                    cuta = Mid(cuta, 1, 34)
                    swif = swif & Space(100)
                    swif = Mid(swif, 1, 11)
                    pais = pais & Space(100)
                    pais = Mid(pais, 1, 2)
                    ' nomPais returns 45 characters: the country name in 1 to 40 and its flag in
                    ' 41 to 45.
                    xpai = nomPais(pais)
                    upai = Mid(xpai, 41, 5)
                    xpai = Mid(xpai, 1, 40)

                    ' Account line layout: key 1-6, type 8, record number 10-15, country name
                    ' 17-56, code 58-59, account 61-94, SWIFT 96-106, flag 108-112. cargarListView
                    ' reads the fields back at these positions.
                    sLinTmp = clav & " 2 " & tmpNum & " " & xpai & " " & _
                                pais & " " & cuta & " " & swif & " " & _
                                upai

                    ' 320 characters plus the CR LF added by PrintLine make every record exactly
                    ' 322 bytes, equal to tBenefi.LenBuffer, which is what lets cargarListView
                    ' seek by record number.
                    sLinTmp = sLinTmp & Space(320 - Len(sLinTmp))
                    PrintLine(nCanTmp, sLinTmp)
                    TabLib(iConReg) = clav & " 2 " & tmpNum
                Next reg
                ' Sentinel key 999999 sorts after every real key. A grid row is only emitted when
                ' the key changes, so the sentinel forces the last beneficiary to be shown. It
                ' reuses the last record number because the grid loop reads a record for every
                ' entry, including this one. With no record at all there is none to reuse, and
                ' no beneficiary to show.
                If iConReg > 0 Then
                    iConReg = iConReg + 1
                    TabLib(iConReg) = "999999" & " 1 " & tmpNum
                End If
            Catch exc As Exception
                MessageBox.Show("ERROR al cargar CUENTAS BENEFICIARIOS:" & vbCrLf & _
                exc.Message, " -- ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                sflag = False
            End Try
            ' FileClose with no argument closes every file opened with FileOpen.
            FileClose()
        End If
    End Sub
    ''' <summary>
    ''' Scans slots 1 to 300 and stops at the first matching code. The name is padded or cut to 40
    ''' and the flag to 5: name "Francia" with flag "True" gives "Francia" plus 33 spaces plus "True
    ''' ". With no match the return value is never assigned.
    ''' </summary>
    Function nomPais(ByRef codigo As String) As String
        Dim nombre, marca As String
        Dim i As Integer
        For i = 1 To 300
            If tPai1(i) = codigo Then
                nombre = tPai2(i) & Space(100)
                nombre = Mid(nombre, 1, 40)
                marca = tPai3(i) & Space(100)
                marca = Mid(marca, 1, 5)
                nomPais = nombre & marca
                Exit For
            End If
        Next i
    End Function
    ''' <summary>
    ''' Writes one line per beneficiary to the temporary file and one key per line to TabLib. Output
    ''' mode truncates the file, so this pass must run before cargarCuentas. Columns read: 0 key, 1
    ''' reference, 2 province, 4 name, 5 address, 6 postcode, 8 email, 9 town.
    ''' </summary>
    Sub cargarBeneficiarios(ByRef NombreTabla As String)
        Dim reg As System.Data.DataRow
        Dim tmpNum As String

        nCanTmp = FreeFile()
        If abrirFichero(nCanTmp, sFilTmp, OpenMode.Output) <> 0 Then
            MsgBox("Error al abrir el fichero " & sFilTmp)
            FileClose(nCanTmp)
        Else
            Try
                For Each reg In dbDataSet.Tables(NombreTabla).Rows

                    If IsDBNull(reg.Item(1)) Then
                        refe = ""
                    Else
                        refe = reg.Item(1)
                    End If

                    If IsDBNull(reg.Item(4)) Then
                        nomb = ""
                    Else
                        nomb = reg.Item(4)
                    End If

                    If IsDBNull(reg.Item(5)) Then
                        domi = ""
                    Else
                        domi = reg.Item(5)
                    End If

                    If IsDBNull(reg.Item(9)) Then
                        loca = ""
                    Else
                        loca = reg.Item(9)
                    End If

                    If IsDBNull(reg.Item(6)) Then
                        cpos = ""
                    Else
                        cpos = reg.Item(6)
                    End If
                    If IsDBNull(reg.Item(10)) Then
                        pais = ""
                    Else
                        pais = reg.Item(10)
                    End If
                    If IsDBNull(reg.Item(8)) Then
                        mail = ""
                    Else
                        mail = reg.Item(8)
                    End If
                    If IsDBNull(reg.Item(0)) Then
                        clav = ""
                    Else
                        clav = reg.Item(0)
                    End If
                    If IsDBNull(reg.Item(2)) Then
                        prov = ""
                    Else
                        prov = reg.Item(2)
                    End If
                    iConReg = iConReg + 1
                    ' Six-digit record number, for example iConReg 37 gives "000037", so string
                    ' order matches numeric order in the sort.
                    tmpNum = New String("0", 6 - Len(Trim(Str(iConReg)))) & Trim(Str(iConReg))
                    clav = New String("0", 6 - Len(clav)) & clav
                    refe = refe & Space(100)
                    refe = Mid(refe, 1, 12)
                    nomb = nomb & Space(100)
                    nomb = Mid(nomb, 1, 40)
                    domi = domi & Space(100)
                    domi = Mid(domi, 1, 70)
                    loca = loca & Space(100)
                    loca = Mid(loca, 1, 31)
                    cpos = cpos & Space(100)
                    cpos = Mid(cpos, 1, 5)
                    mail = mail & Space(100)
                    mail = Mid(mail, 1, 63)
                    pais = pais & Space(100)
                    pais = Mid(pais, 1, 2)

                    prov = prov & Space(100)
                    prov = Mid(prov, 1, 36)

                    ' Beneficiary line layout: key 1-6, type 8, record number 10-15, reference
                    ' 17-28, name 30-69, address 71-140, town 142-172, province 174-209, postcode
                    ' 211-215, email 217-279.
                    sLinTmp = clav & " 1 " & tmpNum & " " & refe & " " & nomb & " " & _
                                domi & " " & loca & " " & prov & " " & cpos & " " & _
                                mail
                    sLinTmp = sLinTmp & Space(320 - Len(sLinTmp))
                    PrintLine(nCanTmp, sLinTmp)
                    TabLib(iConReg) = clav & " 1 " & tmpNum
                Next reg
            Catch exc As Exception
                MessageBox.Show("ERROR al cargar BENEFICIARIOS:" & vbCrLf & _
                exc.Message, " -- ", MessageBoxButtons.OK, MessageBoxIcon.Error)
                sflag = False
            End Try
            FileClose()
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the grid from the sorted keys. Lines that share a beneficiary key are merged into
    ''' one row: the type 1 line fills the personal fields and each type 2 line fills the next free
    ''' account slot.
    ''' </summary>
    Sub cargarListView()
        Dim i As Integer
        nCanTmp = FreeFile()
        ' Binary mode lets Seek jump to any byte, which the record reads below need.
        If abrirFichero(nCanTmp, sFilTmp, OpenMode.Binary) <> 0 Then
            MsgBox("Error al abrir el fichero " & sFilTmp)
            FileClose(nCanTmp)
        Else
            ' Clear removes both the items and the columns before they are rebuilt.
            ListView1.Clear()

            With ListView1
                .View = View.Details
                .FullRowSelect = True
                .GridLines = True
                .LabelEdit = True
                .HideSelection = True
                .Activation = ItemActivation.TwoClick
                .GridLines = True
                .MultiSelect = False
                .ForeColor = Color.Blue
                .BackColor = Color.White
                .Sort()
                .Columns.Clear()
            End With
            'ESPECIFICAR CAMPOS POR SU POSICION
            ListView1.Columns.Add("", 0, HorizontalAlignment.Left)
            ListView1.Columns.Add(" ", 10, HorizontalAlignment.Center)
            ListView1.Columns.Add("COD-BEN", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("NOMBRE", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("DOMICILIO", 50, HorizontalAlignment.Left)
            ListView1.Columns.Add("LOCALIDAD", 50, HorizontalAlignment.Left)
            ListView1.Columns.Add("PROVINCIA", 50, HorizontalAlignment.Left)
            ListView1.Columns.Add("POSTAL", 50, HorizontalAlignment.Center)
            ListView1.Columns.Add("PAIS", 50, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 30, HorizontalAlignment.Left)
            ListView1.Columns.Add("CUENTA", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("SWIFT", 70, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 60, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 30, HorizontalAlignment.Left)
            ListView1.Columns.Add("CUENTA", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("SWIFT", 70, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 60, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 30, HorizontalAlignment.Left)
            ListView1.Columns.Add("CUENTA", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("SWIFT", 70, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 60, HorizontalAlignment.Left)
            ListView1.Columns.Add("PAIS", 30, HorizontalAlignment.Left)
            ListView1.Columns.Add("CUENTA", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("SWIFT", 70, HorizontalAlignment.Left)

            ListView1.Columns.Add("EMAIL", 80, HorizontalAlignment.Left)
            ListView1.Columns.Add("", 0, HorizontalAlignment.Left)

            ' Empty slots before the first group, so its first account lands in slot 1.
            cuen(1) = ""
            cuen(2) = ""
            cuen(3) = ""
            cuen(4) = ""

            ppai(1) = ""
            ppai(2) = ""
            ppai(3) = ""
            ppai(4) = ""

            abpa(1) = ""
            abpa(2) = ""
            abpa(3) = ""
            abpa(4) = ""

            swit(1) = ""
            swit(2) = ""
            swit(3) = ""
            swit(4) = ""

            ueur(1) = ""
            ueur(2) = ""
            ueur(3) = ""
            ueur(4) = ""

            ' Empty slots are skipped, and since the sort moves them to the front the real keys
            ' are the tail of the table.
            For iLee = 1 To 100000
                If Not TabLib(iLee) = "" Then
                    ' sflag arrives True from the load chain; the first key only sets the current
                    ' group and emits nothing.
                    If sflag = True Then
                        sflag = False
                        refBen = Mid(TabLib(iLee), 1, 6)
                    End If
                    ' A changed key means the previous group is complete. Its row is validated and
                    ' emitted before the current entry's record is read, so the row holds only the
                    ' previous group's data.
                    If Not refBen = Mid(TabLib(iLee), 1, 6) Then
                        'controlar informacion registro
                        sLiBas = "00000000000000000000000"
                        controlDatos()
                        Dim fila As ListViewItem = ListView1.Items.Add("")

                        ' The status cell is red when any mask position is non-zero and green
                        ' otherwise.
                        If Not sLiBas = "00000000000000000000000" Then
                            fila.SubItems.Add(" ").BackColor = Color.Red
                        Else
                            fila.SubItems.Add(" ").BackColor = Color.Green
                        End If
                        ' Each checked cell turns yellow when its mask digit is non-zero: 1
                        ' reference, 2 name, 6 postcode, 7-10 accounts 1-4, 11-14 SWIFT 1-4.
                        If Not Mid(sLiBas, 1, 1) = "0" Then
                            fila.SubItems.Add(refe).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(refe).BackColor = Color.White

                        End If
                        If Not Mid(sLiBas, 2, 1) = "0" Then
                            fila.SubItems.Add(nomb).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(nomb).BackColor = Color.White
                        End If
                        fila.SubItems.Add(domi)
                        fila.SubItems.Add(loca)
                        fila.SubItems.Add(prov)
                        If Not Mid(sLiBas, 6, 1) = "0" Then
                            fila.SubItems.Add(cpos).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(cpos).BackColor = Color.White
                        End If
                        fila.SubItems.Add(ppai(1)) 'pais cta 1
                        fila.SubItems.Add(abpa(1)) 'pais y cta 1
                        If Not Mid(sLiBas, 7, 1) = "0" Then
                            fila.SubItems.Add(cuen(1)).BackColor = Color.Yellow ' cta 1
                        Else
                            fila.SubItems.Add(cuen(1)).BackColor = Color.White ' cta 1
                        End If

                        If Not Mid(sLiBas, 11, 1) = "0" Then
                            fila.SubItems.Add(swit(1)).BackColor = Color.Yellow 'swit 1
                        Else
                            fila.SubItems.Add(swit(1)).BackColor = Color.White 'swit 1
                        End If


                        fila.SubItems.Add(ppai(2)) 'pais cta 2
                        fila.SubItems.Add(abpa(2)) 'pais y cta 2
                        If Not Mid(sLiBas, 8, 1) = "0" Then
                            fila.SubItems.Add(cuen(2)).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(cuen(2)).BackColor = Color.White
                        End If

                        If Not Mid(sLiBas, 12, 1) = "0" Then
                            fila.SubItems.Add(swit(2)).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(swit(2)).BackColor = Color.White
                        End If

                        fila.SubItems.Add(ppai(3)) 'pais cta 3
                        fila.SubItems.Add(abpa(3)) 'pais y cta 3
                        If Not Mid(sLiBas, 9, 1) = "0" Then
                            fila.SubItems.Add(cuen(3)).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(cuen(3)).BackColor = Color.White
                        End If

                        If Not Mid(sLiBas, 13, 1) = "0" Then
                            fila.SubItems.Add(swit(3)).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(swit(3)).BackColor = Color.White
                        End If

                        fila.SubItems.Add(ppai(4)) 'pais cta 4
                        fila.SubItems.Add(abpa(4)) 'pais y cta 4
                        If Not Mid(sLiBas, 10, 1) = "0" Then
                            fila.SubItems.Add(cuen(4)).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(cuen(4)).BackColor = Color.White
                        End If

                        If Not Mid(sLiBas, 14, 1) = "0" Then
                            fila.SubItems.Add(swit(4)).BackColor = Color.Yellow
                        Else
                            fila.SubItems.Add(swit(4)).BackColor = Color.White
                        End If
                        fila.SubItems.Add(mail)
                        fila.SubItems.Add(sLiBas)
                        ' Without this the item's own style overrides the subitems, and the
                        ' per-cell BackColor values would not show.
                        fila.UseItemStyleForSubItems = False

                        ' The account slots are cleared so the next beneficiary's accounts start
                        ' again at slot 1.
                        cuen(1) = ""
                        cuen(2) = ""
                        cuen(3) = ""
                        cuen(4) = ""

                        ppai(1) = ""
                        ppai(2) = ""
                        ppai(3) = ""
                        ppai(4) = ""

                        abpa(1) = ""
                        abpa(2) = ""
                        abpa(3) = ""
                        abpa(4) = ""

                        swit(1) = ""
                        swit(2) = ""
                        swit(3) = ""
                        swit(4) = ""

                        ueur(1) = ""
                        ueur(2) = ""
                        ueur(3) = ""
                        ueur(4) = ""
                        refBen = Mid(TabLib(iLee), 1, 6)
                    End If

                    ' Characters 10 to 15 of the key hold the record number, converted implicitly
                    ' from text to a number.
                    iConReg = Mid(TabLib(iLee), 10, 6)
                    ' FileGet with a String in Binary mode reads as many bytes as the string
                    ' holds, so sBenefi is pre-sized to one 322-byte record.
                    sBenefi = Space(tmpBenefi.Len)
                    ' Record n starts at byte (n-1)*322+1: record 3 starts at byte 645.
                    Seek(nCanTmp, (iConReg - 1) * tmpBenefi.Len + 1)
                    FileGet(nCanTmp, sBenefi)
                    tmpBenefi.Get = sBenefi
                    ' The last two bytes of the record are the CR LF written by PrintLine.
                    sLinTmp = Mid(tmpBenefi.Buffer, 1, tmpBenefi.Len - 2)
                    'coger los datos de la linea en cuestion
                    'montar los datos de linea y componerlos en la posicion correspondiente
                    If Mid(TabLib(iLee), 8, 1) = "1" Then
                        refe = Mid(sLinTmp, 17, 12)
                        nomb = Mid(sLinTmp, 30, 40)
                        domi = Mid(sLinTmp, 71, 70)
                        loca = Mid(sLinTmp, 142, 31)
                        prov = Mid(sLinTmp, 174, 36)
                        cpos = Mid(sLinTmp, 211, 5)
                        mail = Mid(sLinTmp, 217, 63)
                    Else
                        ' A filled slot holds at least 34 padded characters, so it never reads as
                        ' "" again. A fifth or later account finds no free slot and is not shown.
                        For i = 1 To 4
                            If cuen(i) = "" Then
                                ppai(i) = Mid(sLinTmp, 17, 40)
                                abpa(i) = Mid(sLinTmp, 58, 2)
                                cuen(i) = Mid(sLinTmp, 61, 34)
                                swit(i) = Mid(sLinTmp, 96, 11)
                                ueur(i) = Trim(Mid(sLinTmp, 108, 5))
                                Exit For
                            End If

                        Next
                    End If

                End If

            Next iLee
            FileClose()
        End If
    End Sub
    ''' <summary>
    ''' Writes error codes into sLiBas. Position 1 is missing reference and 2 missing name.
    ''' Positions 7-10 are accounts 1-4 and 11-14 SWIFT 1-4. Position 6 is the postcode. Other
    ''' positions stay "0".
    ''' </summary>
    Sub controlDatos()
        Dim i As Integer
        'COMPRUEBO SI TIENE TODOS LOS DATOS DEL TELEX Y SI NO RESULTA ERRONEO PONGO EN SLIBAS EL VALOR ADECUADO
        If Trim(refe) = "" Then Mid(sLiBas, 1, 1) = "1"
        If Trim(nomb) = "" Then Mid(sLiBas, 2, 1) = "1"
        ' With no account at all, code 3 goes in position 7, the first account's position.
        If Trim(cuen(1)) = "" And Trim(cuen(2)) = "" And Trim(cuen(3)) = "" And Trim(cuen(4)) = "" Then
            Mid(sLiBas, 7, 1) = "3"
        Else
            For i = 1 To 4
                If Len(cuen(i)) > 0 Then
                    ' An account beginning with "ES" gets code 1.
                    If Mid(cuen(i), 1, 2) = "ES" Then
                        Mid(sLiBas, i + 6, 1) = "1"
                    Else
                        ' When the country's flag text is "True" and the account's first two
                        ' characters differ from the country code, the account gets code 2.
                        If ueur(i) = "True" And Not abpa(i) = Mid(cuen(i), 1, 2) Then Mid(sLiBas, i + 6, 1) = "2"
                    End If
                    If Not Trim(swit(i)) = "" Then
                        ' A SWIFT shorter than six characters gets code 1. Otherwise characters 5
                        ' and 6, the country part of a BIC, must equal the country code, or it
                        ' gets code 2.
                        If Len(Trim(swit(i))) < 6 Then
                            Mid(sLiBas, i + 10, 1) = "1"
                        Else
                            If Not Mid(swit(i), 5, 2) = abpa(i) Then Mid(sLiBas, i + 10, 1) = "2"
                        End If
                    End If
                End If
            Next
        End If
        ' Empty postcodes are not checked. "28O01" is not numeric and gives 1; "123  " is numeric
        ' but three digits long and gives 2; "00000" gives 3.
        If Not Trim(cpos) = "" Then
            If Not IsNumeric(cpos) Then
                Mid(sLiBas, 6, 1) = "1"
            Else
                If Not Len(Trim(cpos)) = 5 Then
                    Mid(sLiBas, 6, 1) = "2"
                Else
                    If cpos = "00000" Then Mid(sLiBas, 6, 1) = "3"
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' FileOpen under an error trap: returns 0 once the file is open, or the error number when it
    ''' cannot be opened (locked, unwritable or a folder), so that the caller shows its message.
    ''' </summary>
    Function abrirFichero(ByVal nCan As Integer, ByVal sFil As String, ByVal modo As OpenMode) As Integer
        On Error Resume Next
        FileOpen(nCan, sFil, modo, OpenAccess.Default, OpenShare.Default)
        abrirFichero = Err.Number
    End Function
    ''' <summary>
    ''' Opens the shared connection that abrirTabla uses; a failure is shown and clears sflag so the
    ''' chain stops.
    ''' </summary>
    Sub ConectarBD()
        Dim cnxPrueba As System.Data.OleDb.OleDbConnection
        If My.Computer.FileSystem.FileExists(siAbierta) Then
        End If
        cnxPrueba = New System.Data.OleDb.OleDbConnection(CadenaConexion)
        Try
            dbConnection = New System.Data.OleDb.OleDbConnection(CadenaConexion)
            dbConnection.Open()
        Catch exc As Exception
            MessageBox.Show("Error al crear la conexión:" & vbCrLf & exc.Message)
            sflag = False
        End Try
    End Sub
    ''' <summary>
    ''' Fills a fresh DataSet with every row of the table, stored under the table's own name so the
    ''' loaders can find it with dbDataSet.Tables(NombreTabla). Each loader must run before the next
    ''' abrirTabla replaces the DataSet.
    ''' </summary>
    Sub abrirTabla(ByRef NombreTabla As String)
        dbDataSet = New DataSet
        dbDataAdapter = New OleDb.OleDbDataAdapter(sSel0 & NombreTabla, dbConnection)
        Dim builder As New OleDb.OleDbCommandBuilder(dbDataAdapter)

        ' AddWithKey also loads the table's primary-key information into the DataTable.
        dbDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        Try
            dbDataAdapter.Fill(dbDataSet, NombreTabla)
        Catch exc As Exception
            MessageBox.Show("Error en Fill:" & vbCrLf & exc.Message)
            sflag = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes the grid out: rows whose mask is all zeros go to the output file, and the others go
    ''' to the log with one message per failed check. Both files are truncated at the start.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim fila As ListViewItem
        Dim items As ListView.ListViewItemCollection
        nCanOut = FreeFile()
        If abrirFichero(nCanOut, sFilOut, OpenMode.Output) <> 0 Then
            MsgBox("Error al abrir el fichero " & sFilOut)
            FileClose(nCanOut)
        Else
            nCanLog = FreeFile()
            If abrirFichero(nCanLog, sFilLog, OpenMode.Output) <> 0 Then
                MsgBox("Error al abrir el fichero " & sFilLog)
                FileClose(nCanOut, nCanLog)
            Else
                items = ListView1.Items

                'SIN SEPARADORES
                sLinOut = "Referencia   Nombre de beneficiario                   Domicilio del beneficiario                                             Localidad del beneficiario      Provincia                            Código Postal Pais CTA beneficiaria 1                  ISO Pais     Cuenta 1                           Swift       Pais CTA beneficiaria 2                  ISO Pais     Cuenta 2                           Swift       Pais CTA beneficiaria 3                  ISO Pais     Cuenta 3                           Swift       Pais CTA beneficiaria 4                  ISO Pais     Cuenta 4                           Swift       Nombre de Contacto                       Email de contacto                                               Nombre de contacto                       Email de contacto                                             "
                PrintLine(nCanOut, sLinOut)
                PrintLine(nCanLog, sLinOut)

                sLinOut = "------------ ------------- -------------------------- ------------------------------------------- -------------------------- ------------------------------- ------------------------------------ ------------- ---------------------------------------- ------------ ---------------------------------- ----------- ---------------------------------------- ------------ ---------------------------------- ----------- ---------------------------------------- ------------ ---------------------------------- ----------- ---------------------------------------- ------------ ---------------------------------- ----------- ---------------------------------------- --------------------------------------------------------------- ---------------------------------------- --------------------------------------------------------------"
                PrintLine(nCanOut, sLinOut)
                PrintLine(nCanLog, sLinOut)
                Try
                    For Each fila In items
                        ' Each cell is trimmed, then padded or cut to the width it had in the
                        ' temporary file.
                        refe = Trim(fila.SubItems(2).Text) & Space(100)
                        refe = Mid(refe, 1, 12)
                        nomb = Trim(fila.SubItems(3).Text) & Space(100)
                        nomb = Mid(nomb, 1, 40)
                        domi = Trim(fila.SubItems(4).Text) & Space(100)
                        domi = Mid(domi, 1, 70)
                        loca = Trim(fila.SubItems(5).Text) & Space(100)
                        loca = Mid(loca, 1, 31)
                        prov = Trim(fila.SubItems(6).Text) & Space(100)
                        prov = Mid(prov, 1, 36)
                        cpos = Trim(fila.SubItems(7).Text) & Space(100)
                        cpos = Mid(cpos, 1, 5)

                        ppai(1) = Trim(fila.SubItems(8).Text) & Space(100)
                        ppai(1) = Mid(ppai(1), 1, 40)
                        abpa(1) = Trim(fila.SubItems(9).Text) & Space(100)
                        abpa(1) = Mid(abpa(1), 1, 2)
                        cuen(1) = Trim(fila.SubItems(10).Text) & Space(100)
                        cuen(1) = Mid(cuen(1), 1, 34)
                        swit(1) = Trim(fila.SubItems(11).Text) & Space(100)
                        swit(1) = Mid(swit(1), 1, 11)

                        ppai(2) = Trim(fila.SubItems(12).Text) & Space(100)
                        ppai(2) = Mid(ppai(2), 1, 40)
                        abpa(2) = Trim(fila.SubItems(13).Text) & Space(100)
                        abpa(2) = Mid(abpa(2), 1, 2)
                        cuen(2) = Trim(fila.SubItems(14).Text) & Space(100)
                        cuen(2) = Mid(cuen(2), 1, 34)
                        swit(2) = Trim(fila.SubItems(15).Text) & Space(100)
                        swit(2) = Mid(swit(2), 1, 11)

                        ppai(3) = Trim(fila.SubItems(16).Text) & Space(100)
                        ppai(3) = Mid(ppai(3), 1, 40)
                        abpa(3) = Trim(fila.SubItems(17).Text) & Space(100)
                        abpa(3) = Mid(abpa(3), 1, 2)
                        cuen(3) = Trim(fila.SubItems(18).Text) & Space(100)
                        cuen(3) = Mid(cuen(3), 1, 34)
                        swit(3) = Trim(fila.SubItems(19).Text) & Space(100)
                        swit(3) = Mid(swit(3), 1, 11)

                        ppai(4) = Trim(fila.SubItems(20).Text) & Space(100)
                        ppai(4) = Mid(ppai(4), 1, 40)
                        abpa(4) = Trim(fila.SubItems(21).Text) & Space(100)
                        abpa(4) = Mid(abpa(4), 1, 2)
                        cuen(4) = Trim(fila.SubItems(22).Text) & Space(100)
                        cuen(4) = Mid(cuen(4), 1, 34)
                        swit(4) = Trim(fila.SubItems(23).Text) & Space(100)
                        swit(4) = Mid(swit(4), 1, 11)

                        mail = Trim(fila.SubItems(24).Text) & Space(100)
                        mail = Mid(mail, 1, 63)

                        'sLiBas es el campo de control: 0 para bien // distinto de 0 para error
                        sLiBas = Trim(fila.SubItems(25).Text)


                        ' Layout: 199 characters up to the postcode, 9 spaces, four account groups
                        ' of 101 characters each, and 41 blank characters in the contact-name
                        ' column before the 63-character email. That makes 716 characters, padded
                        ' to 821.
                        sLinOut = refe & " " & nomb & " " & domi & " " & loca & " " & prov & " " & cpos & _
                                  Space(9) & ppai(1) & " " & abpa(1) & Space(11) & cuen(1) & " " & swit(1) & " " & _
                                  ppai(2) & " " & abpa(2) & Space(11) & cuen(2) & " " & swit(2) & " " & _
                                  ppai(3) & " " & abpa(3) & Space(11) & cuen(3) & " " & swit(3) & " " & _
                                  ppai(4) & " " & abpa(4) & Space(11) & cuen(4) & " " & swit(4) & " " & _
                                  Space(41) & mail

                        sLinOut = sLinOut & Space(821 - Len(sLinOut))

                        ' The full 23-zero mask is the only value that counts as valid.
                        If sLiBas = "00000000000000000000000" Then
                            PrintLine(nCanOut, sLinOut)
                        Else
                            ' A rejected row is logged first, followed by one message for each
                            ' non-zero mask position.
                            PrintLine(nCanLog, sLinOut)
                            If Mid(sLiBas, 1, 1) = "1" Then PrintLine(nCanLog, "Error BENEFICIARIO SIN REFERENCIA")
                            If Mid(sLiBas, 2, 1) = "1" Then PrintLine(nCanLog, "Error BENEFICIARIO SIN NOMBRE")

                            If Not Mid(sLiBas, 6, 1) = "0" Then PrintLine(nCanLog, "Error en CODIGO POSTAL")

                            If Not Mid(sLiBas, 7, 1) = "0" Then PrintLine(nCanLog, "Error en NUMERO DE CUENTA 1")
                            If Not Mid(sLiBas, 8, 1) = "0" Then PrintLine(nCanLog, "Error en NUMERO DE CUENTA 2")
                            If Not Mid(sLiBas, 9, 1) = "0" Then PrintLine(nCanLog, "Error en NUMERO DE CUENTA 3")
                            If Not Mid(sLiBas, 10, 1) = "0" Then PrintLine(nCanLog, "Error en NUMERO DE CUENTA 4")

                            If Not Mid(sLiBas, 11, 1) = "0" Then PrintLine(nCanLog, "Error en CODIGO SWIFT 1")
                            If Not Mid(sLiBas, 12, 1) = "0" Then PrintLine(nCanLog, "Error en CODIGO SWIFT 2")
                            If Not Mid(sLiBas, 13, 1) = "0" Then PrintLine(nCanLog, "Error en CODIGO SWIFT 3")
                            If Not Mid(sLiBas, 14, 1) = "0" Then PrintLine(nCanLog, "Error en CODIGO SWIFT 4")

                        End If

                    Next fila
                    MessageBox.Show("Proceso terminado - FICHERO CREADO = " & sFilOut)
                Catch exc As Exception
                    MessageBox.Show("Error en Fill:" & vbCrLf & exc.Message)
                    sflag = False
                End Try
                FileClose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies columns 0 (code), 2 (name) and 3 (flag) of each country row into slots from 1 up. A
    ''' table with more than 300 rows runs past the arrays, which throws, is reported by the Catch
    ''' and clears sflag.
    ''' </summary>
    Sub cargarPaises(ByRef NombreTabla As String)
        Dim reg As System.Data.DataRow
        Dim i As Integer = 0
        Try
            For Each reg In dbDataSet.Tables(NombreTabla).Rows
                If IsDBNull(reg.Item(0)) Then
                    cpai = ""
                Else
                    cpai = reg.Item(0)
                End If
                If IsDBNull(reg.Item(2)) Then
                    npai = ""
                Else
                    npai = reg.Item(2)
                End If
                If IsDBNull(reg.Item(3)) Then
                    upai = ""
                Else
                    upai = reg.Item(3)
                End If
                i = i + 1
                tPai1(i) = cpai
                tPai3(i) = upai
                tPai2(i) = npai
            Next reg
        Catch exc As Exception
            MessageBox.Show("ERROR al cargar CUENTAS BENEFICIARIOS:" & vbCrLf & _
            exc.Message, " -- ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            sflag = False
        End Try
    End Sub

    ''' <summary>
    ''' Holds one fixed-length 322-byte record of the temporary file, always padded or cut to that
    ''' length.
    ''' </summary>
    Public Structure tBenefi
        Public _Buffer As String
        Public Const LenBuffer As Integer = 322
        ''' <summary>
        ''' Pads and then cuts: ("AB", 4) gives "AB  " and ("ABCDEF", 4) gives "ABCD".
        ''' </summary>
        Public Function ProperLen(ByVal sElement As String, ByVal nLen As Integer) As String
            Return Microsoft.VisualBasic.Left(sElement & Space(nLen), nLen)
        End Function
        Public Property Buffer() As String
            Get
                Return ProperLen(_Buffer, LenBuffer)
            End Get
            Set(ByVal value As String)
                _Buffer = ProperLen(value, LenBuffer)
            End Set
        End Property
        Public Function Len() As Integer
            Return LenBuffer
        End Function
        Public Function Put() As String
            Return Buffer
        End Function
        ''' <summary>
        ''' Loads a raw record string into the buffer, normalised to 322 characters.
        ''' </summary>
        Public WriteOnly Property [Get]() As String
            Set(ByVal value As String)
                Dim sTmp As String = ProperLen(value, Len())
                Buffer = Microsoft.VisualBasic.Left(sTmp, LenBuffer)
            End Set
        End Property
    End Structure

End Class
