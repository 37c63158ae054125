' Declares the calls into the native session-file library named by DllName, plus the Win32 call
' that controls where Windows looks for it. File-level queries take an integer idxf and channel
' queries also take a channel index. Sample data is read in two calls: get the sample count first,
' then pass caller-allocated arrays of that size to be filled. Functions that return text hand
' back raw pointers that Text turns into .NET strings.
Imports System.Runtime.InteropServices

Friend Module XrkNative
    Friend Const DllName As String = "MatLabXRK-2022-64-ReleaseU.dll"

    ''' <summary>
    ''' Windows loads a DllImport library on its first call, so setting the search directory before
    ''' any call into DllName lets it be found outside the default search path.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Friend Function SetDllDirectory(path As String) As Boolean
    End Function

    ''' <summary>
    ''' Every import from DllName uses Cdecl, which must match how the native exports are compiled
    ''' or the stack is left unbalanced.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_library_date() As IntPtr : End Function

    ''' <summary>
    ''' LPStr sends the path as a single-byte ANSI string, so path characters outside the active
    ''' code page are not carried through unchanged.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function open_file(<MarshalAs(UnmanagedType.LPStr)> fullPath As String) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_last_open_error() As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function close_file_i(idxf As Integer) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_vehicle_name(idxf As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_track_name(idxf As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_racer_name(idxf As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_championship_name(idxf As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_session_type_name(idxf As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_date_and_time(idxf As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_laps_count(idxf As Integer) As Integer : End Function

    ''' <summary>
    ''' start and duration are passed by reference, so the native side writes the lap values into
    ''' the caller's variables, and the Integer return is kept separate from them.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_lap_info(idxf As Integer, idxl As Integer,
                                  ByRef start As Double, ByRef duration As Double) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_session_duration(idxf As Integer, ByRef duration As Double) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_channels_count(idxf As Integer) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_channel_name(idxf As Integer, idxc As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_channel_units(idxf As Integer, idxc As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_GPS_channel_units(idxf As Integer, idxc As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_channel_samples_count(idxf As Integer, idxc As Integer) As Integer : End Function

    ''' <summary>
    ''' times and values are created by the caller and passed as pointers to their first elements,
    ''' so each needs at least cnt elements, usually sized from get_channel_samples_count.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_channel_samples(idxf As Integer, idxc As Integer,
                                         times As Double(), values As Double(), cnt As Integer) As Integer : End Function

    ''' <summary>
    ''' Takes no idxf, so the frequency is set for the library as a whole rather than for one file.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function set_GPS_sample_freq(freq As Double) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_GPS_channels_count(idxf As Integer) As Integer : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_GPS_channel_name(idxf As Integer, idxc As Integer) As IntPtr : End Function

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_GPS_channel_samples_count(idxf As Integer, idxc As Integer) As Integer : End Function

    ''' <summary>
    ''' Mirrors get_channel_samples for GPS channels, with its count from
    ''' get_GPS_channel_samples_count.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Friend Function get_GPS_channel_samples(idxf As Integer, idxc As Integer,
                                             times As Double(), values As Double(), cnt As Integer) As Integer : End Function

    ''' <summary>
    ''' Turns a null pointer into an empty string and otherwise copies the text up to its first null
    ''' byte; the native memory is not freed here.
    ''' </summary>
    Friend Function Text(p As IntPtr) As String
        If p = IntPtr.Zero Then Return ""
        Return Marshal.PtrToStringAnsi(p)
    End Function
End Module
