' Stand-in for the cGPSmapper map compiler, which can't be had here. Called as IMG2BC calls it,
' "cgpsmapper.exe pvx img2bc.mp" in the folder that holds the map file, it reads that .mp file in
' code page 1252, as its CodePage= line says, and writes <FileName>.tdb and <FileName>.img beside it:
' the .tdb with the map's file name, product code, names and tiles, the .img with the tiles and their
' sizes. Neither is in Garmin's real format.
Imports System.IO

Module cgpsmapper

    Sub Main(ByVal args() As String)
        Dim mapValues As New Dictionary(Of String, String)
        Dim tiles As New List(Of String)

        For Each line As String In File.ReadAllLines(args(args.Length - 1), System.Text.Encoding.GetEncoding(1252))
            Dim iEquals As Integer = line.IndexOf("="c)
            If line.StartsWith("IMG=") Then
                tiles.Add(line.Substring(4))
            ElseIf iEquals > 0 Then
                mapValues(line.Substring(0, iEquals)) = line.Substring(iEquals + 1)
            End If
        Next

        Dim sFileName As String = mapValues("FileName")

        Using tdb As New StreamWriter(sFileName & ".tdb")
            For Each sKey As String In {"FileName", "ProductCode", "MapsourceName", "MapsetName", "CDSetName"}
                tdb.WriteLine(sKey & "=" & mapValues(sKey))
            Next
            For Each sTile As String In tiles
                tdb.WriteLine("IMG=" & sTile)
            Next
        End Using

        Using img As New StreamWriter(sFileName & ".img")
            For Each sTile As String In tiles
                img.WriteLine("IMG=" & sTile & " " & New FileInfo(sTile).Length & " bytes")
            Next
        End Using
    End Sub

End Module
