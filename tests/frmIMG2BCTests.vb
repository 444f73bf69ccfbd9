Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' Each test drives the real form through its controls, runs every modal dialog it opens through
''' Answering, and reads the results from the tile folder and the registry.
''' </summary>
Public Class frmIMG2BCTests
    Implements IDisposable

    ''' <summary>
    ''' On 64-bit systems the path goes through Wow6432Node; every registry setup and check below
    ''' builds on this prefix.
    ''' </summary>
    Private ReadOnly sGarmin As String = If(Environment.Is64BitOperatingSystem, "SOFTWARE\Wow6432Node\Garmin", "SOFTWARE\Garmin")
    ''' <summary>
    ''' A random name under Temp gives each test instance a fresh folder: WriteFiles creates it in
    ''' the constructor and Dispose removes it.
    ''' </summary>
    Private ReadOnly sTileFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test; DeleteSubKeyTree
    ''' with False does not throw when no product registrations are left over.
    ''' </summary>
    Public Sub New()
        Registry.LocalMachine.CreateSubKey(sGarmin & "\BaseCamp")
        Registry.LocalMachine.DeleteSubKeyTree(sGarmin & "\Mapsource", False)
        ' In the compiled map only the two top-level eight-digit names become IMG= lines, so
        ' map1.img and the file under sub are there to be passed over; the upper-case .IMG is
        ' still taken.
        WriteFiles(sTileFolder, "11111111.img", "22222222.IMG", "map1.img", "sub/33333333.img")
        ' Restores the working directory, since Integrate_StopsAtAFailedStep moves it to the tile
        ' folder.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(sTileFolder, True)
    End Sub

    Private Sub WriteFiles(ByVal sFolder As String, ByVal ParamArray sNames() As String)
        For Each sName As String In sNames
            ' Creates the parent folder first, so names with a sub/ part can be written.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(sFolder, sName)))
            ' Each file holds its own name, so every tile has a non-zero length.
            File.WriteAllText(Path.Combine(sFolder, sName), sName)
        Next
    End Sub

    ''' <summary>
    ''' Runs the click while a timer answers each dialog it opens with its accept button, and
    ''' returns the texts of the message boxes among them.
    ''' </summary>
    Private Function Answering(ByVal click As Action) As List(Of String)
        Dim lstTexts As New List(Of String)
        ' A Windows Forms timer ticks through the message loop, so it still fires while a modal
        ' dialog runs its own loop inside click().
        Dim tmrAnswer As New Timer With {.Interval = 100}
        AddHandler tmrAnswer.Tick,
            Sub()
                ' ToList takes a copy first, because answering a dialog closes it and changes
                ' Application.OpenForms during the loop.
                For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                    ' Modal forms without a private msgbox_text field are still accepted but add
                    ' no text.
                    Dim fiText As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If fiText IsNot Nothing Then lstTexts.Add(CStr(fiText.GetValue(dialog)))
                    ' Every modal form must have an AcceptButton for this call to work.
                    dialog.AcceptButton.PerformClick()
                Next
            End Sub
        tmrAnswer.Start()
        click()
        ' Stopped as soon as the click returns, so dialogs from later steps are not answered here.
        tmrAnswer.Stop()
        ' Takes the quit message that Application.Exit leaves behind, which would end the next dialog at once.
        Application.DoEvents()
        Return lstTexts
    End Function

    Private Function ShowForm() As frmIMG2BC
        ' Show rather than ShowDialog, so the test thread keeps running and can set controls
        ' directly.
        ShowForm = New frmIMG2BC
        ShowForm.Show()
    End Function

    Private Function ChooseFolder(ByVal frm As frmIMG2BC, ByVal sFolder As String) As List(Of String)
        ' Set before the click so that the accepted browser dialog hands back this folder.
        frm.fbdTileChooser.SelectedPath = sFolder
        Return Answering(AddressOf frm.btnTileChooser.PerformClick)
    End Function

    Private Function Integrate(ByVal sMapName As String) As List(Of String)
        Dim frm As frmIMG2BC = ShowForm()
        ChooseFolder(frm, sTileFolder)
        frm.tbxMapName.Text = sMapName
        Integrate = Answering(AddressOf frm.btnIntegrateToBC.PerformClick)
        frm.Close()
    End Function

    <Fact>
    Public Sub Start_StaysOpenWithBaseCamp_ClosesWithoutIt()
        Dim frm As frmIMG2BC = ShowForm()
        Assert.True(frm.Visible)
        frm.Close()

        ' Without this key, Show ends in exactly one message box and the form disposes itself.
        Registry.LocalMachine.DeleteSubKeyTree(sGarmin & "\BaseCamp", False)
        frm = New frmIMG2BC
        Assert.StartsWith("MapSource could not be found on your computer.", Assert.Single(Answering(AddressOf frm.Show)))
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub ChooseFolder_EnablesMapNameForTiles_ResetsWithoutThem()
        Dim frm As frmIMG2BC = ShowForm()
        Assert.Empty(ChooseFolder(frm, sTileFolder))
        Assert.Equal("Selected Folder: " & sTileFolder, frm.lblTileChooser.Text)
        Assert.True(frm.tbxMapName.Enabled)

        frm.tbxMapName.Text = "Alps"
        ' Neither file counts as a tile: map1.img lacks an eight-digit name and 12345678.img sits
        ' in a sub folder.
        WriteFiles(sTileFolder & "/none", "map1.img", "sub/12345678.img")
        Assert.Equal("Selected folder does not contain any valid tiles.", Assert.Single(ChooseFolder(frm, sTileFolder & "/none")))
        Assert.Equal("", frm.lblTileChooser.Text)
        Assert.Equal("", frm.tbxMapName.Text)
        Assert.False(frm.tbxMapName.Enabled)
        Assert.False(frm.btnIntegrateToBC.Enabled)
        frm.Close()
    End Sub

    <Fact>
    Public Sub MapName_EnablesIntegrateOnlyWhenGiven()
        Dim frm As frmIMG2BC = ShowForm()
        ChooseFolder(frm, sTileFolder)
        frm.tbxMapName.Text = "Alps"
        Assert.True(frm.btnIntegrateToBC.Enabled)
        frm.tbxMapName.Clear()
        Assert.False(frm.btnIntegrateToBC.Enabled)
        frm.Close()
    End Sub

    <Fact>
    Public Sub Integrate_CompilesMovesAndRegistersTheMap()
        Assert.Empty(Integrate("My Alps Map"))

        ' The expected name shows the map name with spaces dropped and cut to eight characters:
        ' "My Alps Map" becomes "MyAlpsMap", then "MyAlpsMa".
        Assert.True(File.Exists(Path.Combine(sTileFolder, "MyAlpsMa.img")))
        ' Lines are sorted so that their order in the .tdb is not tested; 1001 is expected because
        ' the constructor cleared all products.
        Assert.Equal({"CDSetName=My Alps Map", "FileName=MyAlpsMa",
                      "IMG=" & sTileFolder & "/11111111.img", "IMG=" & sTileFolder & "/22222222.IMG",
                      "MapsetName=My Alps Map", "MapsourceName=My Alps Map", "ProductCode=1001"},
                     File.ReadAllLines(Path.Combine(sTileFolder, "MyAlpsMa.tdb")).OrderBy(Function(s) s, StringComparer.Ordinal))
        Dim regProduct As RegistryKey = Registry.LocalMachine.OpenSubKey(sGarmin & "\Mapsource\Products\1001")
        Assert.Equal(sTileFolder & "\MyAlpsMa.tdb", regProduct.GetValue("TDB"))
        Assert.Equal(sTileFolder & "\MyAlpsMa.img", regProduct.GetValue("BMAP"))
        Assert.Equal(sTileFolder & "\", regProduct.GetValue("LOC"))
        Assert.False(Directory.Exists(Path.GetTempPath() & "IMG2BC"))

        ' Because 1001 is now registered, a second run with the same name takes 1002 and
        ' overwrites the same files.
        Assert.Empty(Integrate("My Alps Map"))
        Assert.Contains("ProductCode=1002", File.ReadAllLines(Path.Combine(sTileFolder, "MyAlpsMa.tdb")))
    End Sub

    <Fact>
    Public Sub Integrate_StopsAtAFailedStep()
        WriteFiles(sTileFolder & "/gone", "12345678.img")
        Dim frm As frmIMG2BC = ShowForm()
        ChooseFolder(frm, sTileFolder & "/gone")
        ' Deleting the folder after it was chosen makes the failure happen at integration rather
        ' than at choosing.
        Directory.Delete(sTileFolder & "/gone", True)
        frm.tbxMapName.Text = "Alps"
        Assert.StartsWith("Cannot access selected tile directory.", Assert.Single(Answering(AddressOf frm.btnIntegrateToBC.PerformClick)))

        Environment.CurrentDirectory = sTileFolder
        Assert.StartsWith("Cannot access Temp directory.", Assert.Single(Integrate("Alps")))
        ' No Products key means that no step after the failed one ran.
        Assert.Null(Registry.LocalMachine.OpenSubKey(sGarmin & "\Mapsource\Products"))
    End Sub

    <Fact>
    Public Sub Integrate_TakesTheCodeAfterTheHighestRegistered()
        ' Codes 999 through 1009 are registered, so the new map takes 1010 and every existing key
        ' must keep its LOC value.
        For iCode As Integer = 999 To 1009
            Registry.LocalMachine.CreateSubKey(sGarmin & "\Mapsource\Products\" & iCode).SetValue("LOC", "map " & iCode)
        Next

        Assert.Empty(Integrate("Alps"))

        Dim regProducts As RegistryKey = Registry.LocalMachine.OpenSubKey(sGarmin & "\Mapsource\Products")
        Assert.Equal(sTileFolder & "\", regProducts.OpenSubKey("1010").GetValue("LOC"))
        For iCode As Integer = 999 To 1009
            Assert.Equal("map " & iCode, regProducts.OpenSubKey(CStr(iCode)).GetValue("LOC"))
        Next
    End Sub

End Class
