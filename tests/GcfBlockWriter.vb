Imports System.IO

''' <summary>
''' Builds GCF files for the tests: 1024-byte big-endian blocks with the system and stream ids,
''' the time code (days from 1989-11-17 above 17 bits of seconds of day), the rate code at 13,
''' the compression code at 14, the record count at 15, the first sample at 16, the
''' differences from 20 and the last sample after the records.
''' </summary>
Public Class GcfBlockWriter
    Public ReadOnly Path As String = IO.Path.GetTempFileName()

    ''' <summary>The value of an id written in base 36, as "STN1".</summary>
    Public Shared Function Id(ByVal text As String) As UInteger
        For Each c As Char In text
            Id = Id * 36UI + CUInt("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(c))
        Next
    End Function

    ''' <summary>Adds a block holding samples as differences of 4 \ compression bytes each.</summary>
    Public Sub AddBlock(ByVal systemId As String, ByVal streamId As String, ByVal start As Date, _
        ByVal rateCode As Byte, ByVal compression As Byte, ByVal samples() As Integer)

        Dim b(0 To 1023) As Byte
        Dim span As TimeSpan = start - New Date(1989, 11, 17)
        Dim records As Integer = samples.Length \ compression
        PutBig(b, 0, Id(systemId), 4)
        PutBig(b, 4, Id(streamId), 4)
        PutBig(b, 8, CLng(span.Days) * 131072 + CLng(span.TotalSeconds) Mod 86400, 4)
        b(13) = rateCode
        b(14) = compression
        b(15) = CByte(records)
        PutBig(b, 16, samples(0), 4)
        For k As Integer = 1 To samples.Length - 1
            PutBig(b, 20 + k * (4 \ compression), samples(k) - samples(k - 1), 4 \ compression)
        Next
        PutBig(b, 20 + records * 4, samples(samples.Length - 1), 4)
        Using f As New FileStream(Path, FileMode.Append)
            f.Write(b, 0, 1024)
        End Using
    End Sub

    Private Shared Sub PutBig(ByVal b() As Byte, ByVal at As Integer, ByVal value As Long, ByVal width As Integer)
        For k As Integer = width - 1 To 0 Step -1
            b(at + k) = CByte(value And 255)
            value >>= 8
        Next
    End Sub
End Class
