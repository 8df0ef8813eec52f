' Wraps a native card-payment library loaded from a fixed path. It exposes several sale variants,
' a void by reference, report, close and "last" requests, copy printing, and a configuration call.
' Each wrapper calls one native export and copies the returned pointer to ANSI, null-terminated
' text into a .NET String, so callers only handle strings. The class keeps no state of its own
' between calls.
Imports System.Runtime.InteropServices
''' <summary>
''' The Declare statements inside a class are implicitly Shared, so they can be called without an
''' instance. The underscore wrappers are instance methods and need a dllcredicard object.
''' </summary>
Public Class dllcredicard
    ' ****REALIZAR UNA VENTA**************
    Public Declare Function venta Lib "C:\pnp\dllcredicard.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef track1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef track2 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cedula As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef vcc As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef monto As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef tipo As String) As IntPtr
    ''' <summary>
    ''' ventac, ventad, ventaa and ventacr share venta's six-string signature. With VBByRefStr, the
    ''' marshaler copies each argument into a native buffer and copies any change the DLL makes back
    ''' into the variable that was passed.
    ''' </summary>
    Public Declare Function ventac Lib "C:\pnp\dllcredicard.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef track1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef track2 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cedula As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef vcc As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef monto As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef tipo As String) As IntPtr
    Public Declare Function ventad Lib "C:\pnp\dllcredicard.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef track1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef track2 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cedula As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef vcc As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef monto As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef tipo As String) As IntPtr
    Public Declare Function ventaa Lib "C:\pnp\dllcredicard.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef track1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef track2 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cedula As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef vcc As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef monto As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef tipo As String) As IntPtr
    Public Declare Function ventacr Lib "C:\pnp\dllcredicard.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef track1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef track2 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef cedula As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef vcc As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef monto As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef tipo As String) As IntPtr
    'REALIZAR UNA ANULACION***********
    Public Declare Function anulacion Lib "C:\pnp\dllcredicard.dll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef track1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef track2 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef refrencia As String) As IntPtr
    ''' <summary>
    ''' The parameterless exports return a pointer to text held by the DLL. The DLL loads on the
    ''' first call: if the file is missing at that path, the call throws DllNotFoundException, and
    ''' if an export name is absent it throws EntryPointNotFoundException.
    ''' </summary>
    Public Declare Function emiterescr Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function emiteresdb Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function emiteresam Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function cierre Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function cierrea Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function cierred Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function cierrec Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    Public Declare Function ultima Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    ' EMITIR VOUCHER COPIAS*
    Public Declare Function emitecopia Lib "C:\pnp\dllcredicard.dll" () As IntPtr
    ''' <summary>
    ''' config returns nothing, so its wrapper has no response to convert.
    ''' </summary>
    Public Declare Sub config Lib "C:\pnp\dllcredicard.dll" ()
    ''' <summary>
    ''' Only monto comes from the caller. The track1, track2, cedula, vcc and tipo slots of the
    ''' native call receive the local strings set to "P". Because monto is ByVal here, anything the
    ''' DLL writes back into it changes only this method's copy.
    ''' </summary>
    Public Function venta_(ByVal track1 As String, ByVal track2 As String, ByVal cedula As String, ByVal vcc As String, ByVal monto As String, ByVal tipo As String) As String
        Dim respons As String = ""
        Dim sTrack1 As String = "P"
        Dim sTrack2 As String = "P"
        Dim sCedula As String = "P"
        Dim sVcc As String = "P"
        Dim sTipo As String = "P"
        ' The "" assigned above is always replaced. PtrToStringAnsi yields Nothing when the DLL
        ' returns a zero pointer, so callers can receive Nothing as well as text.
        respons = Marshal.PtrToStringAnsi(venta(sTrack1, sTrack2, sCedula, sVcc, monto, sTipo))
        Return respons
    End Function
    ''' <summary>
    ''' This follows the same steps as venta_ and differs only in the native entry called. The five
    ''' sale wrappers are parallel, so a change to one usually belongs in all five.
    ''' </summary>
    Public Function ventac_(ByVal track1 As String, ByVal track2 As String, ByVal cedula As String, ByVal vcc As String, ByVal monto As String, ByVal tipo As String) As String
        Dim respons As String = ""
        Dim sTrack1 As String = "P"
        Dim sTrack2 As String = "P"
        Dim sCedula As String = "P"
        Dim sVcc As String = "P"
        Dim sTipo As String = "P"
        respons = Marshal.PtrToStringAnsi(ventac(sTrack1, sTrack2, sCedula, sVcc, monto, sTipo))
        Return respons
    End Function
    Public Function ventad_(ByVal track1 As String, ByVal track2 As String, ByVal cedula As String, ByVal vcc As String, ByVal monto As String, ByVal tipo As String) As String
        Dim respons As String = ""
        Dim sTrack1 As String = "P"
        Dim sTrack2 As String = "P"
        Dim sCedula As String = "P"
        Dim sVcc As String = "P"
        Dim sTipo As String = "P"
        respons = Marshal.PtrToStringAnsi(ventad(sTrack1, sTrack2, sCedula, sVcc, monto, sTipo))
        Return respons
    End Function
    Public Function ventaa_(ByVal track1 As String, ByVal track2 As String, ByVal cedula As String, ByVal vcc As String, ByVal monto As String, ByVal tipo As String) As String
        Dim respons As String = ""
        Dim sTrack1 As String = "P"
        Dim sTrack2 As String = "P"
        Dim sCedula As String = "P"
        Dim sVcc As String = "P"
        Dim sTipo As String = "P"
        respons = Marshal.PtrToStringAnsi(ventaa(sTrack1, sTrack2, sCedula, sVcc, monto, sTipo))
        Return respons
    End Function
    Public Function ventacr_(ByVal track1 As String, ByVal track2 As String, ByVal cedula As String, ByVal vcc As String, ByVal monto As String, ByVal tipo As String) As String
        Dim respons As String = ""
        Dim sTrack1 As String = "P"
        Dim sTrack2 As String = "P"
        Dim sCedula As String = "P"
        Dim sVcc As String = "P"
        Dim sTipo As String = "P"
        respons = Marshal.PtrToStringAnsi(ventacr(sTrack1, sTrack2, sCedula, sVcc, monto, sTipo))
        Return respons
    End Function
    ''' <summary>
    ''' refrencia is forwarded by reference from the caller, while both track slots get "P". Any
    ''' write-back into refrencia stays inside this method because the parameter is ByVal.
    ''' </summary>
    Public Function anulacion_(ByVal track1 As String, ByVal track2 As String, ByVal refrencia As String) As String
        Dim respons As String = ""
        Dim sTrack1 As String = "P"
        Dim sTrack2 As String = "P"
        respons = Marshal.PtrToStringAnsi(anulacion(sTrack1, sTrack2, refrencia))
        Return respons
    End Function
    ''' <summary>
    ''' emiterescr_, emiteresdb_ and emiteresam_ each return the text of their own native report
    ''' export unchanged, or Nothing on a zero pointer.
    ''' </summary>
    Public Function emiterescr_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(emiterescr())
        Return respons
    End Function
    Public Function emiteresdb_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(emiteresdb())
        Return respons
    End Function
    Public Function emiteresam_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(emiteresam())
        Return respons
    End Function
    ''' <summary>
    ''' The four close wrappers map one-to-one to cierre, cierrea, cierrec and cierred. They are
    ''' listed in a different order from the Declare lines, so match them by name.
    ''' </summary>
    Public Function cierre_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(cierre())
        Return respons
    End Function
    Public Function cierrea_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(cierrea())
        Return respons
    End Function
    Public Function cierrec_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(cierrec())
        Return respons
    End Function
    Public Function cierred_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(cierred())
        Return respons
    End Function
    ''' <summary>
    ''' This returns whatever text the native ultima export produces, copied before the method
    ''' returns.
    ''' </summary>
    Public Function ultima_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(ultima())
        Return respons
    End Function
    ''' <summary>
    ''' The copy request takes no arguments, so it can only refer to a voucher the DLL itself
    ''' selects.
    ''' </summary>
    Public Function emitecopia_() As String
        Dim respons As String = ""
        respons = Marshal.PtrToStringAnsi(emitecopia())
        Return respons
    End Function
    ''' <summary>
    ''' This is the only wrapper with no result. Any failure shows up as an exception from the
    ''' native call, not as a response string.
    ''' </summary>
    Public Sub config_()
        config()
    End Sub
End Class
