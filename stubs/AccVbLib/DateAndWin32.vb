' Stand-in for the maker's base library AccVbLib: date and time helpers (DateAndTimeLib) and the
' Win32 members the project calls, done with .NET means on this machine.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace AccVbLib

    Public Module DateAndTimeLib
        ''' <summary>
        ''' UTC as 17 digits: yyyyMMddHHmmssfff.
        ''' </summary>
        Public Function DAT_GetCurrentTimeInUTC17() As String
            Return Date.UtcNow.ToString("yyyyMMddHHmmssfff")
        End Function

        Public Function DAT_DateTimeToDisplayFormat(ByVal dt As Date) As String
            Return dt.ToString("yyyy-MM-dd HH:mm:ss")
        End Function

        Public Function DAT_GetCurrentTimeInDisplayFormat() As String
            Return DAT_DateTimeToDisplayFormat(Now)
        End Function

        ''' <summary>
        ''' Seconds since 0001-01-01, local time.
        ''' </summary>
        Public Function DAT_GetCurrentSecond() As Long
            Return Now.Ticks \ TimeSpan.TicksPerSecond
        End Function

        ''' <summary>
        ''' Time since the program started, as hh:mm.
        ''' </summary>
        Public Function DAT_GetElapsedOperatingTime() As String
            Dim ts As TimeSpan = Now - AccVbLib.StartTime
            Return CInt(Math.Floor(ts.TotalHours)).ToString("00") & ":" & ts.Minutes.ToString("00")
        End Function
    End Module

    Public Module Win32

        <StructLayout(LayoutKind.Sequential)>
        Public Structure MEMORYSTATUSEX
            Public dwLength As Integer
            Public dwMemoryLoad As Integer
            Public ullTotalPhys As Long
            Public ullAvailPhys As Long
            Public ullTotalPageFile As Long
            Public ullAvailPageFile As Long
            Public ullTotalVirtual As Long
            Public ullAvailVirtual As Long
            Public ullAvailExtendedVirtual As Long
        End Structure

        ''' <summary>
        ''' Memory handed out by the MultipointFile stand-in is allocated with Marshal.AllocHGlobal;
        ''' its handle is the pointer itself.
        ''' </summary>
        Public Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
            Return hMem
        End Function

        Public Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
            Return hMem <> IntPtr.Zero
        End Function

        Public Function GlobalFree(ByVal hMem As IntPtr) As IntPtr
            If hMem <> IntPtr.Zero Then Marshal.FreeHGlobal(hMem)
            Return IntPtr.Zero
        End Function

        Public Sub Sleep(ByVal iMilliseconds As Integer)
            Threading.Thread.Sleep(iMilliseconds)
        End Sub

        ''' <summary>
        ''' Copies iLen bytes at the pointer into the string, one character a byte.
        ''' </summary>
        Public Sub CopyMemoryIntoString(ByRef s As String, ByVal ptr As IntPtr, ByVal iLen As Long)
            Dim aby(CInt(iLen) - 1) As Byte
            Marshal.Copy(ptr, aby, 0, CInt(iLen))
            s = AccVb_Encoding.GetString(aby)
        End Sub

        ''' <summary>
        ''' Fills the structure with this machine's figures (/proc/meminfo, the process's virtual
        ''' memory) or, without /proc, the runtime's.
        ''' </summary>
        Public Function GlobalMemoryStatusEx(ByRef lpBuffer As MEMORYSTATUSEX) As Boolean
            Dim dicInfo As New Dictionary(Of String, Long)
            If File.Exists("/proc/meminfo") Then
                For Each sLine As String In File.ReadAllLines("/proc/meminfo")
                    Dim asParts() As String = sLine.Split({":"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    If asParts.Length >= 2 Then dicInfo(asParts(0)) = CLng(asParts(1)) * 1024L
                Next
            End If
            With lpBuffer
                .ullTotalPhys = If(dicInfo.ContainsKey("MemTotal"), dicInfo("MemTotal"), Environment.WorkingSet)
                .ullAvailPhys = If(dicInfo.ContainsKey("MemAvailable"), dicInfo("MemAvailable"), 0L)
                .ullTotalPageFile = .ullTotalPhys + If(dicInfo.ContainsKey("SwapTotal"), dicInfo("SwapTotal"), 0L)
                .ullAvailPageFile = .ullAvailPhys + If(dicInfo.ContainsKey("SwapFree"), dicInfo("SwapFree"), 0L)
                .ullTotalVirtual = If(IntPtr.Size = 8, 1L << 47, 1L << 32)
                .ullAvailVirtual = .ullTotalVirtual - Process.GetCurrentProcess.VirtualMemorySize64
                .dwMemoryLoad = If(.ullTotalPhys = 0, 0, CInt(100 - .ullAvailPhys * 100 \ .ullTotalPhys))
            End With
            Return True
        End Function
    End Module

End Namespace
