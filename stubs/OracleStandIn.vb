' Stand-in for the Oracle theme store (the database cannot be had here): one text file
' "<ThemeID>.txt" per theme in a folder. Each line is one object, its fields separated by tabs:
' the ExternalID, the vertices as "x y" separated by ";", then one "Name=Value" per attribute.
Imports System.Globalization
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Public Class OracleStandIn

    Private ReadOnly pApp As OOCKernel.Application
    Private ReadOnly pFolder As String

    Public Sub New(ByVal App As OOCKernel.Application, ByVal Folder As String)
        pApp = App
        pFolder = Folder
        App.OracleLoadThemeHandlerAdress = AddressOf LoadTheme
        App.OracleSaveThemeHandlerAdress = AddressOf SaveTheme
        App.OracleGeomChangedIDAdress = AddressOf GeomChangedID
    End Sub

    Private Function ThemeFile(ByVal Theme As cOOCTheme) As String
        Return IO.Path.Combine(pFolder, Theme.ID & ".txt")
    End Function

    ''' <summary>
    ''' Adds the stored objects with their ExternalIDs: modification and drawing are off while
    ''' loading, so the kernel neither renumbers nor cuts them.
    ''' </summary>
    Public Sub LoadTheme(ByVal Theme As cOOCTheme)
        If Not IO.File.Exists(ThemeFile(Theme)) Then Return
        Dim themeIDs As New TORTERIOArray, externalIDs As New TORTERIOArray, vertizeArs As New TORTERIOArray, attributeCols As New TORTERIOArray
        For Each line As String In IO.File.ReadAllLines(ThemeFile(Theme))
            If line.Trim = "" Then Continue For
            Dim fields As String() = line.Split(ControlChars.Tab)
            themeIDs.Add(Theme.ID)
            externalIDs.Add(Long.Parse(fields(0), CultureInfo.InvariantCulture))
            Dim vertizes As New TORTERIOArray
            For Each pnt As String In fields(1).Split(";"c)
                Dim xy As String() = pnt.Trim.Split(" "c)
                vertizes.Add(New OOCGeomBaseXYZR(Double.Parse(xy(0), CultureInfo.InvariantCulture), Double.Parse(xy(1), CultureInfo.InvariantCulture), 0))
            Next
            vertizeArs.Add(vertizes)
            Dim attributes As New Collection
            For i As Integer = 2 To fields.Length - 1
                Dim att As New TORTERIOAttribute(fields(i).Substring(0, fields(i).IndexOf("=")), fields(i).Substring(fields(i).IndexOf("=") + 1))
                attributes.Add(att, att.Key)
            Next
            attributeCols.Add(attributes)
        Next
        Dim modifyEnable As Boolean = pApp.GeomModifyEnable, drawEnable As Boolean = pApp.GeomDrawEnable
        pApp.GeomModifyEnable = False
        pApp.GeomDrawEnable = False
        Dim added As Integer = pApp.GeomAdd(New OOCKernelMessage, themeIDs, externalIDs, vertizeArs, attributeCols)
        pApp.GeomModifyEnable = modifyEnable
        pApp.GeomDrawEnable = drawEnable
        Console.WriteLine("LOAD theme " & Theme.ID & ": " & added & " of " & externalIDs.Count & " objects added")
    End Sub

    Public Sub SaveTheme(ByVal Theme As cOOCTheme)
        Dim lines As New List(Of String)
        For Each geom As OOCGeomBase In Theme.GeomObjects
            Dim fields As New List(Of String) From {geom.ExternalID.ToString(CultureInfo.InvariantCulture)}
            Dim pnts As New List(Of String)
            For Each pnt As OOCGeomBaseXYZR In geom.Vertizes
                pnts.Add(pnt.X.ToString("R", CultureInfo.InvariantCulture) & " " & pnt.Y.ToString("R", CultureInfo.InvariantCulture))
            Next
            fields.Add(String.Join(";", pnts))
            If geom.Attributes IsNot Nothing Then
                For Each att As TORTERIOAttribute In geom.Attributes
                    fields.Add(att.Name & "=" & Convert.ToString(att.Value, CultureInfo.InvariantCulture))
                Next
            End If
            lines.Add(String.Join(ControlChars.Tab, fields))
        Next
        IO.File.WriteAllLines(ThemeFile(Theme), lines)
        Console.WriteLine("SAVE theme " & Theme.ID & ": " & lines.Count & " objects")
    End Sub

    Public Sub GeomChangedID(ByVal oldID As Long, ByVal newID As Long)
        Console.WriteLine("CHANGEDID " & oldID & " -> " & newID)
    End Sub

End Class
