Imports System.Runtime.InteropServices

''' <summary>The ANSI DEVMODE of ChangeDisplaySettingsA / EnumDisplaySettingsA (display fields).</summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
Public Structure DEVMODE1
    ''' <summary>
    ''' Marshaled inline as a fixed 32-byte ANSI buffer, so longer names are cut and the offsets of
    ''' later fields stay fixed.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmDeviceName As String
    Public dmSpecVersion As Short
    Public dmDriverVersion As Short
    ''' <summary>
    ''' Set to the marshaled size of this structure before the Win32 call, which reads it to know
    ''' which layout it was given.
    ''' </summary>
    Public dmSize As Short
    Public dmDriverExtra As Short
    ''' <summary>
    ''' Bit flags marking which later fields hold valid values, such as resolution or refresh rate.
    ''' </summary>
    Public dmFields As Integer
    ''' <summary>
    ''' These four fields are the display arm of the Win32 union that printers use for paper
    ''' settings.
    ''' </summary>
    Public dmPositionX As Integer
    Public dmPositionY As Integer
    Public dmDisplayOrientation As Integer
    Public dmDisplayFixedOutput As Integer
    Public dmColor As Short
    Public dmDuplex As Short
    Public dmYResolution As Short
    Public dmTTOption As Short
    Public dmCollate As Short
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmFormName As String
    Public dmLogPixels As Short
    Public dmBitsPerPel As Integer
    Public dmPelsWidth As Integer
    Public dmPelsHeight As Integer
    Public dmDisplayFlags As Integer
    Public dmDisplayFrequency As Integer
    Public dmICMMethod As Integer
    Public dmICMIntent As Integer
    Public dmMediaType As Integer
    Public dmDitherType As Integer
    Public dmReserved1 As Integer
    Public dmReserved2 As Integer
    Public dmPanningWidth As Integer
    Public dmPanningHeight As Integer
End Structure
