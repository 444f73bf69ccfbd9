' Lets the user pick a folder of numerically named .img tiles and a map name, then builds a map
' from them and registers it. Choosing a folder fills lstIMGFileList and sSelectedPath and enables
' the name box, and a non-empty name enables the integrate button. Integrating copies the bundled
' compiler into a temp folder and writes img2bc.mp listing every tile. It then runs the compiler,
' copies the resulting .img and .tdb back into the tile folder, and writes a new numbered product
' entry under HKLM pointing at them. All registry paths come from GetRegistryRoot, so reads and
' writes use the same root.
Imports System.IO
Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Public Class frmIMG2BC

    ''' <summary>
    ''' Full paths of the matching tiles, in the order Directory.GetFiles returned them; each
    ''' becomes one IMG= line in the [Files] section.
    ''' </summary>
    Private lstIMGFileList As New List(Of String)
    ''' <summary>
    ''' Folder picked in the last confirmed dialog; it is the destination for the compiled files and
    ''' the path stored in the registry.
    ''' </summary>
    Private sSelectedPath As String = Nothing

    ''' <summary>
    ''' The BaseCamp subkey is opened only to test that it exists and is closed again at once; if it
    ''' is absent the user is told and the form is closed.
    ''' </summary>
    Private Sub frmIMG2BC_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '
        'Check 4 Mapsource in Registry
        '
        Dim regDefaultBaseCamp As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey(GetRegistryRoot() & "\BaseCamp")

        'Exist Basecamp oder Mapsource in Registry?
        If IsNothing(regDefaultBaseCamp) Then
            '
            'show Error Message and 
            'Quit Program by user
            '
            MessageBox.Show("MapSource could not be found on your computer." & vbCrLf & _
                             "Program will be closed now.", "IMG2BC", _
                             MessageBoxButtons.OK, _
                             MessageBoxIcon.Error)

            Me.Close()

        Else
            regDefaultBaseCamp.Close()
        End If
    End Sub

    Private Sub btnTileChooser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTileChooser.Click
        Dim bFoundTiles As Boolean = False
        Dim mMatch As Match
        Dim arrTemp() As String
        Dim sTemp As String

        With fbdTileChooser

            .Description = "Select tile folder"

            If .ShowDialog = Windows.Forms.DialogResult.OK Then

                'Speichern des Ordnerplfades für später
                sSelectedPath = .SelectedPath

                'forget the tiles of a previously selected folder
                lstIMGFileList.Clear()

                'get all files (*.img)
                arrTemp = Directory.GetFiles(sSelectedPath)

                'check if there are any files that match tilenames "12345678.img"
                For Each sTemp In arrTemp

                    ' The folder path is regex-escaped, then one separator, digits only and .img
                    ' at the end, case-insensitive. For folder C:\T, C:\T\12345678.img matches but
                    ' C:\T\map.img and C:\T\12a.img do not; GetFiles is not recursive, so
                    ' subfolders are never scanned.
                    mMatch = Regex.Match(sTemp, Regex.Escape(sSelectedPath) & "[\\/]([0-9]+)\.img$", RegexOptions.IgnoreCase)

                    If mMatch.Success Then

                        'if yes, add it to binding list
                        lstIMGFileList.Add(sTemp)
                        bFoundTiles = True

                    End If

                Next

            End If

            ' Cancelling the dialog also lands in the Else branch, because bFoundTiles is still
            ' False.
            If bFoundTiles Then

                'Ordnerpfad anzeigen
                lblTileChooser.Text = "Selected Folder: " & sSelectedPath
                'enable 2 typ in map name
                lblMapName.Enabled = True
                tbxMapName.Enabled = True

            Else

                MessageBox.Show("Selected folder does not contain any valid tiles.", "IMG2BC", _
                                   MessageBoxButtons.OK, _
                                   MessageBoxIcon.Warning)

                lblTileChooser.Text = ""
                ' Clearing the text raises TextChanged, which already disables the integrate
                ' button before the explicit line below.
                tbxMapName.Clear()

                lblMapName.Enabled = False
                tbxMapName.Enabled = False
                btnIntegrateToBC.Enabled = False

            End If

        End With

    End Sub

    ''' <summary>
    ''' In VB a string compared with Nothing equals the empty string, so the button is enabled as
    ''' soon as the box holds any character, spaces included.
    ''' </summary>
    Private Sub tbxMapName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbxMapName.TextChanged
        'Wenn tbxMapName NICHT leer ist, den Button enablen
        If tbxMapName.Text <> Nothing Then

            btnIntegrateToBC.Enabled = True

        Else
            btnIntegrateToBC.Enabled = False
        End If

    End Sub

    Private Sub btnIntegrateToBC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIntegrateToBC.Click
        '
        'create img2bc.mp using List
        '

        Dim prcCGPSmapper As Process
        Dim sTmpIMGFileName As String = Nothing
        Dim sMapFileName As String = Nothing
        Dim iProductCode As Integer = 1
        Dim strSubKeyNames() As String
        Dim regNewEntry As RegistryKey

        'copy files from resources folder to temp folder
        Try
            ' The three files are copied from the current working directory into a fixed temp
            ' subfolder, overwriting leftovers of an earlier run.
            Directory.CreateDirectory(Path.GetTempPath() & "IMG2BC")

            File.Copy("cgpsmapper.exe", Path.GetTempPath & "IMG2BC\cgpsmapper.exe", True)
            File.Copy("sendg.dll", Path.GetTempPath & "IMG2BC\sendg.dll", True)
            File.Copy("sort.img", Path.GetTempPath & "IMG2BC\sort.img", True)

        Catch ex As Exception
            MessageBox.Show("Cannot access Temp directory." & vbCrLf & _
                            "Program will be closed now.", "IMG2BC", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)

            Application.Exit()
            Exit Sub

        End Try

        'next free key (unused 2 avoid driveletter open- crashes)
        Dim reg As RegistryKey = Registry.LocalMachine.OpenSubKey(GetRegistryRoot() & "\Mapsource\Products")

        If Not reg Is Nothing Then
            strSubKeyNames = reg.GetSubKeyNames()
            ' Names are compared as integers, so 999 sorts before 1001; a plain string sort would
            ' put 1001 first and pick the wrong maximum.
            Array.Sort(strSubKeyNames, Function(x, y) CInt(x).CompareTo(CInt(y)))

            If strSubKeyNames.GetLength(0) > 0 Then
                ' The new code is one above the highest existing one, and gaps are not reused:
                ' subkeys 1001 and 1005 give 1006.
                iProductCode = CInt(strSubKeyNames(strSubKeyNames.GetLength(0) - 1)) + 1
            Else
                ' An existing but empty Products key and a missing one both start numbering at
                ' 1001.
                iProductCode = 1001
            End If
            reg.Close()
        Else
                iProductCode = 1001
        End If

        Try

            'filename 4 map (cut off to 8 letters)
            sMapFileName = Mid(Replace(tbxMapName.Text, " ", ""), 1, 8)

            'create mp-file
            Dim mapfile As StreamWriter = New StreamWriter(Path.GetTempPath & "IMG2BC\img2bc.mp", False, System.Text.Encoding.GetEncoding(1252))

            ' ProductCode is the same number later used as the registry subkey name. The three
            ' name fields take the full text with spaces, unlike FileName.
            mapfile.Write( _
                    "[MAP]" & vbCrLf & _
                    "FileName=" & sMapFileName & vbCrLf & _
                    "MapVersion=100" & vbCrLf & _
                    "CodePage=1252" & vbCrLf & _
                    "ProductCode=" & iProductCode.ToString & vbCrLf & _
                    "Color=32" & vbCrLf & _
                    "Levels=2" & vbCrLf & _
                    "Level0=12" & vbCrLf & _
                    "Level1=11" & vbCrLf & _
                    "Zoom0=5" & vbCrLf & _
                    "Zoom1=6" & vbCrLf & _
                    "MapsourceName=" & tbxMapName.Text & vbCrLf & _
                    "MapsetName=" & tbxMapName.Text & vbCrLf & _
                    "CDSetName=" & tbxMapName.Text & vbCrLf & _
                    "[End-Map]" & vbCrLf & _
                    "[Files]" & vbCrLf)

            For Each sTmpIMGFileName In lstIMGFileList
                mapfile.WriteLine("IMG=" & sTmpIMGFileName)
            Next sTmpIMGFileName

            mapfile.WriteLine("[End-Files]")
            mapfile.Close()

        Catch except As Exception
            MessageBox.Show("Could not create file.", "IMG2BC", _
                       MessageBoxButtons.OK, _
                       MessageBoxIcon.Error)
            Exit Sub

        End Try

        'cgpsmapper starten
        prcCGPSmapper = New Process

        With prcCGPSmapper

            .StartInfo.FileName = Path.GetTempPath & "IMG2BC\cgpsmapper.exe"
            .StartInfo.WorkingDirectory = Path.GetTempPath & "IMG2BC"
            .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            ' img2bc.mp is resolved against the working directory set above. WaitForExit blocks
            ' the UI thread until the compiler ends, so its output files exist before they are
            ' copied.
            .StartInfo.Arguments = "pvx img2bc.mp"
            .Start()
            .WaitForExit()
            .Close()

        End With

        'copy *.img from temp folder 2 selected tile 
        Try

            'copy files, overwriting those of an earlier run with the same map name
            File.Copy(Path.GetTempPath & "IMG2BC\" & sMapFileName & ".img", sSelectedPath & "\" & sMapFileName & ".img", True)
            ' The compiler names its output after FileName= in the map file, so both copies must
            ' use the same sMapFileName.
            File.Copy(Path.GetTempPath & "IMG2BC\" & sMapFileName & ".tdb", sSelectedPath & "\" & sMapFileName & ".tdb", True)

        Catch except As Exception
            MessageBox.Show("Cannot access selected tile directory." & vbCrLf & _
                            "Check directory permissions, please.", "IMG2BC", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)

            Application.Exit()
            Exit Sub

        End Try

        'Produktcode vergeben (wenn bereits verwendet) und damit Eintrag in Registry vornehmen
        Try

            'create new seubkey path
            Registry.LocalMachine.CreateSubKey(GetRegistryRoot() & _
                "\Mapsource\Products\" & iProductCode.ToString).Close()

            'open new subkey
            regNewEntry = Registry.LocalMachine.OpenSubKey( _
                GetRegistryRoot() & "\Mapsource\Products\" & iProductCode.ToString, True)

            'Setzen der Registry Einträge
            regNewEntry.SetValue("TDB", sSelectedPath & "\" & sMapFileName & ".tdb")
            ' Both values point at the copies in the tile folder, not the temp files, because the
            ' temp folder is deleted below.
            regNewEntry.SetValue("BMAP", sSelectedPath & "\" & sMapFileName & ".img")
            ' LOC is stored with a trailing backslash.
            regNewEntry.SetValue("LOC", sSelectedPath & "\")
            regNewEntry.Close()

        Catch except As Exception
            MessageBox.Show("Cannot access Windows Registry." & vbCrLf & _
                            "Check permissions, please.", "IMG2BC", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)

            ' Application.Exit does not leave this method, so the temp folder is still deleted
            ' after this message.
            Application.Exit()

        End Try

        'delete temp directory
        Try
            ' Deletion is recursive and any error is ignored, so a locked file only leaves the
            ' temp folder behind.
            Directory.Delete(Path.GetTempPath & "IMG2BC", True)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' On a 64-bit Windows, HKLM\SOFTWARE keys of 32-bit programs are redirected to Wow6432Node, so
    ''' the path must name that node explicitly to reach them.
    ''' </summary>
    Private Function GetRegistryRoot() As String

        'Determine Wow6432Node or not 4 Win7 64bit
        If System.Environment.Is64BitOperatingSystem Then
            Return "SOFTWARE\Wow6432Node\Garmin"
        Else
            Return "SOFTWARE\Garmin"
        End If

    End Function

End Class
