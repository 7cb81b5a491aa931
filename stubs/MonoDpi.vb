' Stand-in for Control.LogicalToDeviceUnits and Control.DeviceDpi, which Mono's Windows Forms
' lacks. Compiled into the build under Mono only; both read the display's real DPI.
Imports System.Runtime.CompilerServices

Public Module MonoDpi

    ''' <summary>The DPI of the display the control is shown on.</summary>
    <Extension>
    Public Function DeviceDpi(control As Control) As Integer
        Using g = Graphics.FromHwnd(IntPtr.Zero)
            Return CInt(Math.Round(g.DpiX))
        End Using
    End Function

    ''' <summary>Scales a size given at 96 DPI to the display's DPI.</summary>
    <Extension>
    Public Function LogicalToDeviceUnits(control As Control, value As Integer) As Integer
        Return CInt(Math.Round(value * DeviceDpi(control) / 96.0))
    End Function

End Module
