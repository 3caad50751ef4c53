' Wraps the Windows multimedia (winmm) MIDI API for listing, opening, reading from and writing to
' MIDI ports. The API class holds the raw declarations, and MidiInputPort and MIDIOutputPort each
' keep the handle that winmm fills in on open and pass it to every later call. Input travels from
' the native callback into the MidiMsgArrived event. Output goes out either as one packed short
' message or as a byte buffer wrapped in a MIDIHDR that is prepared, sent and unprepared in that
' order. A port must be opened first, since its handle field starts at zero.
#Region "Imports"

Imports System.Runtime.InteropServices

#End Region

Module MIDIModule

    Class API
        Public Declare Function midiInGetNumDevs Lib "winmm.dll" Alias "midiInGetNumDevs" () As Integer

        ''' <summary>
        ''' Auto picks the ANSI or wide entry point, matching CharSet.Auto on the caps structures so
        ''' that Marshal.SizeOf gives the size the chosen entry point expects.
        ''' </summary>
        Declare Auto Function midiInGetDevCaps Lib "winmm.dll" Alias "midiInGetDevCaps" (ByVal DeviceID As Integer, ByRef DevCaps As MIDIINCAPS, ByVal Size As Integer) As Integer
        ''' <summary>
        ''' The winmm result code is marshalled as Boolean, so success (0) comes back as False and
        ''' any error code as True.
        ''' </summary>
        Public Declare Function midiInOpen Lib "winmm.dll" Alias _
                "midiInOpen" (ByRef DeviceHandle As Integer, _
                              ByVal DeviceID As Integer, _
                              ByVal CallbackFunction As [Delegate], _
                              ByVal Instance As Integer, _
                              ByVal Flags As Integer) As Boolean

        Public Declare Function midiInClose Lib "winmm.dll" Alias "midiInClose" (ByVal DeviceHandle As Integer) As Integer
        Public Declare Function midiInStart Lib "winmm.dll" Alias "midiInStart" (ByVal DeviceHandle As Integer) As Integer
        Public Declare Function midiInStop Lib "winmm.dll" Alias "midiInStop" (ByVal DeviceHandle As Integer) As Integer

        Public Declare Function midiOutGetNumDevs Lib "winmm.dll" Alias "midiOutGetNumDevs" () As Integer
        Public Declare Auto Function midiOutGetDevCaps Lib "winmm.dll" Alias "midiOutGetDevCaps" (ByVal DevNum As Integer, ByRef DevCaps As MIDIOUTCAPS, ByVal SizeOfStruc As Integer) As Integer
        Public Declare Function midiOutOpen Lib "winmm.dll" Alias "midiOutOpen" (ByRef hDev As Integer, ByVal devID As Integer, ByVal cbfunc As Integer, ByVal cbdata As Integer, ByVal cboptions As Integer) As Integer
        Public Declare Sub midiOutClose Lib "winmm.dll" Alias "midiOutClose" (ByVal hdev As Integer)

        Public Declare Function midiOutShortMsg Lib "winmm.dll" Alias "midiOutShortMsg" (ByVal hdev As Integer, ByVal msg As Integer) As Integer
        Public Declare Auto Function midiOutPrepareHeader Lib "winmm.dll" Alias "midiOutPrepareHeader" (ByVal Handle As Integer, ByRef Hdr As MIDIHDR, ByVal Size As Integer) As Integer
        Public Declare Auto Function midiOutUnprepareHeader Lib "winmm.dll" Alias "midiOutUnprepareHeader" (ByVal Handle As Integer, ByRef Hdr As MIDIHDR, ByVal Size As Integer) As Integer
        Public Declare Function midiOutLongMsg Lib "winmm.dll" Alias "midiOutLongMsg" (ByVal hdev As Integer, ByRef Hdr As MIDIHDR, ByVal Size As Integer) As Integer
        Public Declare Auto Function midiOutGetErrorText Lib "winmm.dll" Alias "midiOutGetErrorText" (ByVal ErrorCode As Integer, ByVal Text As String, ByVal TextLength As Integer) As Integer

        ''' <summary>
        ''' Valid device IDs for the open calls run from 0 to this count minus one.
        ''' </summary>
        Public Shared Function NumOutDevices() As Integer
            Return midiOutGetNumDevs()
        End Function

        Public Shared Function NumInDevices() As Integer
            Return midiInGetNumDevs()
        End Function
    End Class

    Public Class MidiInputPort
        Public Event MidiMsgArrived(ByVal msg As Integer, ByVal timestamp As Integer)

        Public DeviceHandle As Integer
        Public Info As MIDIINCAPS

        Private Delegate Function Fptr(ByVal DeviceHandle As Integer, _
                               ByVal MidiMsg As Integer, _
                               ByVal Instance As Integer, _
                               ByVal Param1 As Integer, _
                               ByVal Param2 As Integer) As Boolean

        ''' <summary>
        ''' The delegate is kept in an instance field so it stays reachable while winmm holds its
        ''' pointer; a delegate built inline for the call could be garbage-collected while the
        ''' driver still calls into it.
        ''' </summary>
        Dim MidiCallbackFunctionPtr As Fptr = _
                AddressOf Me.MidiCallbackFunction


        Public Function OpenMidiInPort(ByVal DeviceID) As Object
            ' Caps are read before opening, so Info describes the device even if the open fails;
            ' the caps result code is not checked.
            API.midiInGetDevCaps(DeviceID, Info, Marshal.SizeOf(Info))
            Return API.midiInOpen(DeviceHandle, _
                                  DeviceID, _
                                  MidiCallbackFunctionPtr, 0, _
                                  CALLBACK_FUNCTION)
        End Function

        Public Sub CloseMidiPort()
            ' A nonzero handle counts as an open port.
            If DeviceHandle Then _
                API.midiInClose(DeviceHandle)
        End Sub

        Public Sub StartMidiIn()
            API.midiInStart(DeviceHandle)
        End Sub

        Public Sub StopMidiIn()
            API.midiInStop(DeviceHandle)
        End Sub

        ''' <summary>
        ''' The untyped parameters are Object. The event fires for every callback, whatever the
        ''' MidiMsg value is, so open and close notifications raise it as well as data.
        ''' </summary>
        Private Function MidiCallbackFunction(ByVal DeviceHandle, _
                                              ByVal MidiMsg, _
                                              ByVal Instance, _
                                              ByVal Param1, _
                                              ByVal Param2)
            ' For incoming data, Param1 holds the packed short message and Param2 the timestamp in
            ' milliseconds since midiInStart.
            RaiseEvent MidiMsgArrived(Param1, Param2)
            Return True
        End Function

    End Class

    Public Class MIDIOutputPort
        Public DeviceHandle As Integer
        Public Info As MIDIOUTCAPS

        ''' <summary>
        ''' Callback 0 with CALLBACK_NULL opens the port with no notifications. The result is the
        ''' winmm code, where 0 means success.
        ''' </summary>
        Public Function OpenMidiPort(ByVal DeviceId) As Object
            ' The caps result code is ignored; Info is filled before the open is attempted.
            API.midiOutGetDevCaps(DeviceId, Info, Marshal.SizeOf(Info))
            Return API.midiOutOpen(DeviceHandle, DeviceId, 0, 0, CALLBACK_NULL)
        End Function

        Public Sub CloseMidiPort()
            If DeviceHandle Then _
                API.midiOutClose(DeviceHandle)

        End Sub

        ''' <summary>
        ''' msg is packed low byte first: status, then data1, then data2. Note-on on channel 1 for
        ''' note 60 at velocity 100 is &amp;H90 + (60 &lt;&lt; 8) + (100 &lt;&lt; 16) =
        ''' &amp;H643C90.
        ''' </summary>
        Public Sub SendMsg(ByVal msg)
            If DeviceHandle Then _
                API.midiOutShortMsg(DeviceHandle, msg)
        End Sub

        ''' <summary>
        ''' The first element of data is not sent. The buffer holds elements 1 to the end, so a
        ''' 5-byte array yields m = 4 bytes, copied from data(1) through data(4).
        ''' </summary>
        Public Sub SendLongMsg(ByVal data() As Byte)
            Dim nError As Integer
            Dim Header As MIDIHDR
            Dim m As Integer = data.Length - 1
            Header = New MIDIHDR
            ' Unmanaged memory is needed because winmm reads the bytes through DataPtr, not from
            ' the managed array.
            Header.DataPtr = Marshal.AllocHGlobal(m)

            Dim i As Integer
            For i = 0 To m - 1
                Marshal.WriteByte(Header.DataPtr, i, data(i + 1))
            Next

            Header.BufferLength = m
            Header.BytesRecorded = m
            ' Prepare, send and unprepare must run in this order on the same header. Each error is
            ' shown in a message box, and execution carries on to the next step.
            nError = PrepareHeader(Header)
            If nError Then MsgBox(GetErrorText(nError))
            nError = SendMIDIHDR(Header)
            If nError Then MsgBox(GetErrorText(nError))
            nError = UnPrepareHeader(Header)
            If nError Then MsgBox(GetErrorText(nError))
            ' The buffer is freed only after unprepare, because the header still points at it
            ' until then.
            Marshal.FreeHGlobal(Header.DataPtr)
        End Sub

        Private Function PrepareHeader(ByRef data As MIDIHDR)
            Return API.midiOutPrepareHeader(DeviceHandle, data, Marshal.SizeOf(data))
        End Function

        Private Function SendMIDIHDR(ByRef data As MIDIHDR)
            Return API.midiOutLongMsg(DeviceHandle, data, Marshal.SizeOf(data))
        End Function

        Private Function UnPrepareHeader(ByRef data As MIDIHDR)
            Return API.midiOutUnprepareHeader(DeviceHandle, data, Marshal.SizeOf(data))
        End Function

        ''' <summary>
        ''' The text is returned padded to the 128-character buffer that winmm writes into.
        ''' </summary>
        Private Function GetErrorText(ByVal ErrorCode)
            Dim ErrorText As String
            ErrorText = Space(128)
            API.midiOutGetErrorText(ErrorCode, ErrorText, 128)
            Return ErrorText
        End Function

    End Class

    ''' <summary>
    ''' Field order follows the native MIDIHDR; VB structures default to sequential layout, so no
    ''' StructLayout attribute is required here.
    ''' </summary>
    Public Structure MIDIHDR
        Dim DataPtr As IntPtr
        Dim BufferLength As Integer
        Dim BytesRecorded As Integer
        Dim MhdrID As IntPtr
        Dim Flags As Integer
        Dim Reserved1 As IntPtr
        Dim Reserved2 As IntPtr
        Dim CallbackOffset As Integer

        ''' <summary>
        ''' SizeConst 8 reserves an inline block of eight pointers, so the marshalled size covers
        ''' the full native header.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Reserved3() As IntPtr
    End Structure

    ''' <summary>
    ''' Label is a fixed 32-character inline string, so the struct has a constant size for the caps
    ''' call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MIDIOUTCAPS
        Public ManufacturerID As Short
        Public ProductID As Short
        Public DriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public Label As String
        Public Technology As Short
        Public Voices As Short
        Public Notes As Short
        Public ChannelMask As Short
        Public Support As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MIDIINCAPS
        Public ManufacturerID As Short
        Public ProductID As Short
        Public DriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public Label As String
        Public Support As Integer
    End Structure

    ''' <summary>
    ''' CALLBACK_FUNCTION tells winmm that the callback argument is a function pointer;
    ''' CALLBACK_NULL requests no notifications.
    ''' </summary>
    Public Const CALLBACK_FUNCTION = &H30000
    Public Const CALLBACK_NULL = &H0
End Module
