''' <summary>
''' Reads a GCF file as a caller of ComClassGCF does. Arguments: the file, then optionally a start
''' time, a number of seconds and a comma-separated station list.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim gcf As New zGCF.ComClassGCF()
        Dim systemId As String = "", streamId As String = "", sps As Single
        gcf.ReadGCFsysinfo(args(0), systemId, streamId, sps)
        Console.WriteLine("ReadGCFsysinfo: system_id {0}, stream_id {1}, SPS {2}", systemId, streamId, sps)

        Dim startCode As String = "", doy As Integer, samples() As Integer = {}, stations() As String = {}
        Dim stnNotFound, hata As Boolean, gapSMP As Integer
        gcf.ReadGCF(args(0), startCode, doy, sps, systemId, streamId, samples, Now, 0, stations, stnNotFound, False, True, hata)
        Console.WriteLine("ReadGCF info only: StartDateCode {0}, DOY {1}, SPS {2}", startCode, doy, sps)
        If args.Length < 3 Then Return

        If args.Length > 3 Then stations = args(3).Split(","c)
        gcf.ReadGCF(args(0), startCode, doy, sps, systemId, streamId, samples, CDate(args(1)), CInt(args(2)), _
            stations, stnNotFound, args.Length > 3, False, hata, gapSMP)
        Console.WriteLine("ReadGCF window: StartDateCode {0}, DOY {1}, SPS {2}, system_id {3}, stream_id {4}", startCode, doy, sps, systemId, streamId)
        Console.WriteLine("samples {0}, GapSMP {1}, hata {2}, stnNotFound {3}", samples.Length, gapSMP, hata, stnNotFound)
        Console.WriteLine("first samples: {0}", String.Join(", ", samples.Take(10)))
    End Sub
End Module
