Imports System.IO

Public Class INIDatei
    Private ReadOnly pfad As String

    Public Sub New(pfad As String)
        Me.pfad = pfad
    End Sub

    ''' <summary>
    ''' Reads the whole file on every call. The value is everything after the first '=' of the key's
    ''' line, trimmed and cut to groesse - 1 characters, so groesse 1024 allows 1023 characters and
    ''' groesse must be at least 1.
    ''' </summary>
    Public Function WertLesen(sektion As String, schluessel As String, standard As String, groesse As Integer) As String
        Dim zeilen = Lesen()
        Dim zeile = Suchen(zeilen, sektion, schluessel, Nothing)
        If zeile < 0 Then Return standard
        Return Left(zeilen(zeile).Substring(zeilen(zeile).IndexOf("="c) + 1).Trim(), groesse - 1)
    End Function

    Public Sub WertSchreiben(sektion As String, schluessel As String, wert As String)
        Dim zeilen = Lesen()
        Dim sektionsEnde As Integer
        Dim zeile = Suchen(zeilen, sektion, schluessel, sektionsEnde)
        If zeile >= 0 Then
            zeilen(zeile) = schluessel & "=" & wert
        Else
            If sektionsEnde < 0 Then
                zeilen.Add("[" & sektion & "]")
                sektionsEnde = zeilen.Count
            End If
            ' With the lines [Config], a=1, a blank line and [Other], a new Config key goes in at
            ' index 2, right after a=1 and before the blank line. A missing section is appended at
            ' the end with the key under it.
            zeilen.Insert(sektionsEnde, schluessel & "=" & wert)
        End If
        File.WriteAllLines(pfad, zeilen)
    End Sub

    Private Function Lesen() As List(Of String)
        If Not File.Exists(pfad) Then Return New List(Of String)
        Return File.ReadAllLines(pfad).ToList()
    End Function

    ' Returns the line of the key in the section, or -1; sektionsEnde gets the line after the
    ' section's last entry, or -1 when there is no such section.
    Private Function Suchen(zeilen As List(Of String), sektion As String, schluessel As String, ByRef sektionsEnde As Integer) As Integer
        Dim aktuelleSektion As String = Nothing
        sektionsEnde = -1
        For i = 0 To zeilen.Count - 1
            Dim text = zeilen(i).Trim()
            If text.StartsWith("[") Then
                aktuelleSektion = text.Trim("["c, "]"c)
                If aktuelleSektion = sektion Then sektionsEnde = i + 1
            ElseIf aktuelleSektion = sektion AndAlso text <> "" Then
                If text.Contains("=") AndAlso text.Split("="c)(0).Trim() = schluessel Then Return i
                sektionsEnde = i + 1
            End If
        Next
        Return -1
    End Function
End Class
