' Stand-in for the FSUIPC client library and the simulator behind it, with only what CabinSpeech
' calls. The simulator is the text file named by the environment variable FSUIPC_SIM: while it
' exists the simulator runs, and each of its lines holds an offset in hex and its value in
' decimal, e.g. "0366 1".
Imports System.IO

Namespace FSUIPC
    Public Class FSUIPCConnection
        Friend Shared ReadOnly Offsets As New List(Of Offset)

        Public Shared Property IsOpen As Boolean

        Public Shared Sub Open()
            IsOpen = File.Exists(Environment.GetEnvironmentVariable("FSUIPC_SIM"))
            If Not IsOpen Then Throw New IOException("No simulator is running.")
        End Sub

        ' Reads the offsets of the group, or those declared without a group.
        Public Shared Sub Process(Optional group As String = Nothing)
            If Not IsOpen Then Throw New InvalidOperationException("The connection is not open.")
            Open()
            Dim values As New Dictionary(Of Integer, Long)
            For Each line In File.ReadAllLines(Environment.GetEnvironmentVariable("FSUIPC_SIM"))
                Dim parts = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 2 Then values(Convert.ToInt32(parts(0), 16)) = Long.Parse(parts(1))
            Next
            For Each offset In Offsets
                Dim value As Long
                If offset.Group = group Then
                    values.TryGetValue(offset.Address, value)
                    offset.Read(value)
                End If
            Next
        End Sub
    End Class

    Public MustInherit Class Offset
        Friend ReadOnly Group As String
        Friend ReadOnly Address As Integer

        Friend Sub New(group As String, address As Integer)
            Me.Group = group
            Me.Address = address
            FSUIPCConnection.Offsets.Add(Me)
        End Sub

        Friend MustOverride Sub Read(value As Long)
    End Class

    Public Class Offset(Of T)
        Inherits Offset

        Public Property Value As T

        Public Sub New(address As Integer)
            MyBase.New(Nothing, address)
        End Sub

        Public Sub New(group As String, address As Integer, length As Integer)
            MyBase.New(group, address)
        End Sub

        Friend Overrides Sub Read(value As Long)
            If GetType(T).IsPrimitive Then
                Me.Value = Convert.ChangeType(value, GetType(T))
            Else
                Me.Value = Activator.CreateInstance(GetType(T), value)
            End If
        End Sub
    End Class

    Public Structure FsLatitude
        Friend ReadOnly DecimalDegrees As Double

        Public Sub New(value As Long)
            DecimalDegrees = value * 90.0 / (10001750.0 * 65536 * 65536)
        End Sub
    End Structure

    Public Structure FsLongitude
        Friend ReadOnly DecimalDegrees As Double

        Public Sub New(value As Long)
            DecimalDegrees = value * 360.0 / (65536.0 * 65536 * 65536 * 65536)
        End Sub
    End Structure

    Public Class FsLatLonPoint
        Private ReadOnly latitude As Double
        Private ReadOnly longitude As Double

        Public Sub New(latitude As FsLatitude, longitude As FsLongitude)
            Me.New(latitude.DecimalDegrees, longitude.DecimalDegrees)
        End Sub

        Public Sub New(latitude As Double, longitude As Double)
            Me.latitude = latitude
            Me.longitude = longitude
        End Sub

        ' The great-circle distance by the haversine formula, on an earth of 3440.065 NM radius.
        Public Function DistanceFromInNauticalMiles(other As FsLatLonPoint) As Double
            Dim dLat = (other.latitude - latitude) * Math.PI / 180
            Dim dLon = (other.longitude - longitude) * Math.PI / 180
            Dim a = Math.Sin(dLat / 2) ^ 2 + Math.Cos(latitude * Math.PI / 180) * Math.Cos(other.latitude * Math.PI / 180) * Math.Sin(dLon / 2) ^ 2
            Return 2 * 3440.065 * Math.Asin(Math.Sqrt(a))
        End Function
    End Class
End Namespace
