' Exposes the program's configuration as typed properties over the .NET ApplicationSettingsBase
' store, with one shared, synchronized instance reached through Default. Each property reads or
' writes a named entry through the base class's indexer. When nothing is stored for an entry, the
' base class runs the DefaultSettingValue string through the value type's converter to produce it.
' Application-scoped entries (the colours and several layout numbers) are read-only here.
' User-scoped entries (fonts, margins, pitches, option integers, port strings) have setters and
' persist when Save runs. In Windows Forms builds, the first read of Default hooks application
' shutdown so that settings are saved on exit when the project allows it.
Option Strict On
Option Explicit On


''' <summary>
''' Friend and NotInheritable, so only this assembly uses it and no subclass can add entries.
''' ApplicationSettingsBase finds the settings by reflecting over the properties that carry scope
''' attributes, so a property without ApplicationScopedSetting or UserScopedSetting would not be
''' treated as a setting at all.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Friend NotInheritable Class Settings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Built once, when the class is first used. Synchronized marks the instance so the base class
    ''' guards access to its value collections across threads. The result is cast back to Settings
    ''' so Default can hand out the typed properties. Every caller shares this one object, so a
    ''' value set anywhere is seen everywhere and is written by a single Save.
    ''' </summary>
    Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings), Settings)

    ''' <summary>
    ''' Does nothing itself. ApplicationSettingsBase loads stored values from its settings provider
    ''' when a property is first read, not at construction, so creating the instance touches no
    ''' configuration file.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New()
    End Sub

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    ''' <summary>
    ''' Becomes True once the shutdown handler is attached. It is Shared, so one flag covers every
    ''' read of Default in the process.
    ''' </summary>
    Private Shared addedHandler As Boolean

    ''' <summary>
    ''' Dedicated lock target for attaching the handler. It is private, so no other code can take
    ''' this lock and stall the first read of Default.
    ''' </summary>
    Private Shared addedHandlerLockObject As New Object

    ''' <summary>
    ''' Shutdown handler. The project's save-on-exit switch is read at the moment the application
    ''' closes, so a change to that switch made at run time before exit is honoured. The sender and
    ''' event arguments are not used.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            ' Save writes the user-scoped values. The default local settings provider does not
            ' write application-scoped values back, so the read-only colours and layout numbers
            ' keep their configured values.
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region

    ''' <summary>
    ''' The single access point for the shared instance. In Windows Forms builds, reading it also
    ''' attaches the shutdown save the first time. If Default is never read during a run, no
    ''' automatic save is hooked for that run.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As Settings
        Get

#If _MyType = "WindowsForms" Then
            ' An unlocked test so that, once the handler is in place, later reads return at once
            ' without taking the lock.
            If Not addedHandler Then
                ' Only the first caller or callers reach this lock, because the outer test filters
                ' out every read after the handler is attached.
                SyncLock addedHandlerLockObject
                    ' Tested again inside the lock. Two threads can both pass the outer test
                    ' before either sets the flag. Without this second test, both would attach the
                    ' handler, and Save would then run twice at shutdown.
                    If Not addedHandler Then
                        AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                        ' Set only after AddHandler returns. If attaching throws, the flag stays
                        ' False and the next read of Default tries again.
                        addedHandler = True
                    End If
                End SyncLock
            End If
#End If
            ' Reached on every read, whether or not the handler branch ran. Outside Windows Forms
            ' builds, this return is the whole getter.
            Return defaultInstance
        End Get
    End Property

    ''' <summary>
    ''' Application-scoped colour: read-only here, with its value taken from the application
    ''' configuration or, failing that, the default string. ColorConverter turns "255, 255, 192"
    ''' into red 255, green 255 and blue 192, with alpha 255. Named defaults such as "Red" map to
    ''' the known colour of that name.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("255, 255, 192")> _
    Public ReadOnly Property CursorBodyColour() As Global.System.Drawing.Color
        Get
            ' The key string must match the property name exactly. The base indexer throws
            ' SettingsPropertyNotFoundException for a name it does not know, so renaming the
            ' property without changing this string breaks the getter. Under Option Strict On,
            ' DirectCast is needed to unbox the stored Object, and it fails unless the object
            ' really is a Color.
            Return DirectCast(Me("CursorBodyColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' The named default "Red" yields the known colour Red. That value does not compare equal to a
    ''' colour built with FromArgb from the same components 255, 0, 0, because Color equality also
    ''' compares the name and known-colour state.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Red")> _
    Public ReadOnly Property CursorEdgeColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("CursorEdgeColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Three components, 255, 192 and 128, so the converter supplies alpha 255 and the colour is
    ''' fully opaque.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("255, 192, 128")> _
    Public ReadOnly Property StepCaptureColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("StepCaptureColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Has the same default, 0, 192, 192, as EndSpotColour, but the two are separate entries.
    ''' Changing one in configuration leaves the other untouched.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0, 192, 192")> _
    Public ReadOnly Property ControlSpotColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("ControlSpotColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Reads its own key, so it stays independent of ControlSpotColour even though both default to
    ''' 0, 192, 192.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0, 192, 192")> _
    Public ReadOnly Property EndSpotColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("EndSpotColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Default 0, 192, 0: green 192, red and blue zero, alpha 255.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0, 192, 0")> _
    Public ReadOnly Property SystemBoxColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("SystemBoxColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' The named default "Blue" is also used by AlternativeNoteColour; each has its own key.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Blue")> _
    Public ReadOnly Property TempoColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("TempoColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' "LimeGreen" is a different known colour from the "Green" used by GlobalVolumeColour.
    ''' LimeGreen has components 50, 205, 50, while Green is 0, 128, 0.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("LimeGreen")> _
    Public ReadOnly Property VolumeColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("VolumeColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Named default "Maroon", resolved by ColorConverter to the known colour of that name.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Maroon")> _
    Public ReadOnly Property TimingColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("TimingColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Shares the default "Red" with CursorEdgeColour, yet each has its own key and can be
    ''' configured separately.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Red")> _
    Public ReadOnly Property BarNumberColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("BarNumberColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Shares the named default "Silver" with SilentColour; the two are still independent entries.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Silver")> _
    Public ReadOnly Property HiddenDynamicsColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("HiddenDynamicsColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' User-scoped Integer: it has a setter, and an assigned value lives only in memory until Save
    ''' writes it to the user's configuration. When nothing is stored, the Int32 converter parses
    ''' "33" into the value 33.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("33")> _
    Public Property DynamicsMap1() As Integer
        Get
            ' CType converts the boxed Object to Integer, which Option Strict On requires to be
            ' explicit. The stored object is an Int32 because the setting's declared type is
            ' Integer.
            Return CType(Me("DynamicsMap1"), Integer)
        End Get
        Set(ByVal value As Integer)
            ' Assigning through the indexer raises the base class's SettingChanging event first,
            ' where a handler can cancel the change. If the change goes ahead, the value is stored
            ' and PropertyChanged is raised.
            Me("DynamicsMap1") = value
        End Set
    End Property

    ''' <summary>
    ''' The defaults for DynamicsMap1, 6, 11 and 15 rise 33, 67, 101 and 127. Each is stored on its
    ''' own, and nothing in this class keeps them in that order when one is changed.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("67")> _
    Public Property DynamicsMap6() As Integer
        Get
            Return CType(Me("DynamicsMap6"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("DynamicsMap6") = value
        End Set
    End Property

    ''' <summary>
    ''' Has the same form as the other DynamicsMap entries; the setter accepts any Int32, with no
    ''' range check.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("101")> _
    Public Property DynamicsMap11() As Integer
        Get
            Return CType(Me("DynamicsMap11"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("DynamicsMap11") = value
        End Set
    End Property

    ''' <summary>
    ''' The highest of the four DynamicsMap defaults, 127. No check here ties it to the other three.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("127")> _
    Public Property DynamicsMap15() As Integer
        Get
            Return CType(Me("DynamicsMap15"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("DynamicsMap15") = value
        End Set
    End Property

    ''' <summary>
    ''' A single Integer for the print options. Each set replaces the whole value, and any Int32 is
    ''' accepted and later saved unchanged.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("12336")> _
    Public Property PrintOptions() As Integer
        Get
            Return CType(Me("PrintOptions"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("PrintOptions") = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores whatever Integer it is given. Only when no stored value exists does the
    ''' default come from parsing the attribute string.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("16843008")> _
    Public Property InitialNumbers() As Integer
        Get
            Return CType(Me("InitialNumbers"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("InitialNumbers") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped Integer with no validation. A value written here is read back exactly as set
    ''' until Save or Reload changes what is in memory.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("119")> _
    Public Property PlayingOptions() As Integer
        Get
            Return CType(Me("PlayingOptions"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("PlayingOptions") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 100. Because there is no lower bound, zero or negative values are kept as given.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("100")> _
    Public Property PlayingSpeed() As Integer
        Get
            Return CType(Me("PlayingSpeed"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("PlayingSpeed") = value
        End Set
    End Property

    ''' <summary>
    ''' Assigned independently of MidiBeatData. Save writes whatever values both hold at that
    ''' moment.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("9481")> _
    Public Property MidiBeatChannel() As Integer
        Get
            Return CType(Me("MidiBeatChannel"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MidiBeatChannel") = value
        End Set
    End Property

    ''' <summary>
    ''' The default string must parse as an Int32. Larger text here would make the converter fail
    ''' when the default is first needed.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1082130689")> _
    Public Property MidiBeatData() As Integer
        Get
            Return CType(Me("MidiBeatData"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MidiBeatData") = value
        End Set
    End Property

    ''' <summary>
    ''' Application-scoped Integer: there is no setter, so changing it means editing the application
    ''' configuration, and Save never writes it.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("138625056")> _
    Public ReadOnly Property StaveData1() As Integer
        Get
            Return CType(Me("StaveData1"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' Read-only, like StaveData1 and StaveData3; each reads its own key.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1073741824")> _
    Public ReadOnly Property StaveData2() As Integer
        Get
            Return CType(Me("StaveData2"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' Read-only at run time. Its default is used only when the application configuration gives no
    ''' value.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("6291552")> _
    Public ReadOnly Property StaveData3() As Integer
        Get
            Return CType(Me("StaveData3"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' Read-only. The Int32 converter parses the default text "2" into 2.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("2")> _
    Public ReadOnly Property PageType() As Integer
        Get
            Return CType(Me("PageType"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' User-scoped and writable, unlike FormatParas, which is application-scoped and read-only.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("16777216")> _
    Public Property FormatOptions() As Integer
        Get
            Return CType(Me("FormatOptions"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("FormatOptions") = value
        End Set
    End Property

    ''' <summary>
    ''' Application-scoped counterpart of FormatOptions. Users can change FormatOptions through the
    ''' setter, but this value comes only from configuration.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("107216908")> _
    Public ReadOnly Property FormatParas() As Integer
        Get
            Return CType(Me("FormatParas"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' Read-only Integer with a default of 160. It is not written by Save.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("160")> _
    Public ReadOnly Property GutterSize() As Integer
        Get
            Return CType(Me("GutterSize"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' Read-only Integer with a default of 20.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("20")> _
    Public ReadOnly Property ShadowSize() As Integer
        Get
            Return CType(Me("ShadowSize"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' Default 224, 224, 224, the same as HiddenColour and GutterColour. All three are separate
    ''' keys, so changing one leaves the others alone.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("224, 224, 224")> _
    Public ReadOnly Property SelBlockColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("SelBlockColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Default 128, 128, 255, the same as AlternativeQuietColour; each is read from its own key.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("128, 128, 255")> _
    Public ReadOnly Property TrillDefColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("TrillDefColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' The known colour "Green" has components 0, 128, 0, so its green channel is 128, not 255.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Green")> _
    Public ReadOnly Property GlobalVolumeColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("GlobalVolumeColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Default 255, 128, 0, with alpha 255 supplied by the converter.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("255, 128, 0")> _
    Public ReadOnly Property MidiColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("MidiColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Named default "White". It has the same components as ARGB 255, 255, 255 but, as a known
    ''' colour, is not equal to a colour built from those numbers.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("White")> _
    Public ReadOnly Property PaperColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("PaperColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Named default "Black", the known colour with all three components at zero.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Black")> _
    Public ReadOnly Property InkColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("InkColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Holds a family name as text only. Turning the name into a font, and handling a name that is
    ''' not installed, are left to the code that reads it.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman")> _
    Public Property BodyTextFontFamily() As String
        Get
            Return CType(Me("BodyTextFontFamily"), String)
        End Get
        Set(ByVal value As String)
            Me("BodyTextFontFamily") = value
        End Set
    End Property

    ''' <summary>
    ''' The default string is returned exactly as written; nothing here checks that a family of that
    ''' name exists.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Ariel")> _
    Public Property SansSerifFontFamily() As String
        Get
            Return CType(Me("SansSerifFontFamily"), String)
        End Get
        Set(ByVal value As String)
            Me("SansSerifFontFamily") = value
        End Set
    End Property

    ''' <summary>
    ''' Silent, Quiet and Solo each have an Alternative counterpart with its own key. The two sets
    ''' are read separately, so nothing here links a change in one set to the other.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Silver")> _
    Public ReadOnly Property SilentColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("SilentColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Named default "Gray", the known colour with components 128, 128, 128.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Gray")> _
    Public ReadOnly Property QuietColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("QuietColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Default 192, 0, 0: red only, with alpha 255.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("192, 0, 0")> _
    Public ReadOnly Property SoloColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("SoloColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Alternative counterpart of SilentColour, with default 192, 192, 255.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("192, 192, 255")> _
    Public ReadOnly Property AlternativeSilentColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("AlternativeSilentColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Alternative counterpart of QuietColour; shares its default of 128, 128, 255 with
    ''' TrillDefColour.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("128, 128, 255")> _
    Public ReadOnly Property AlternativeQuietColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("AlternativeQuietColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Alternative counterpart of SoloColour, with the named default "Fuchsia".
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Fuchsia")> _
    Public ReadOnly Property AlternativeSoloColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("AlternativeSoloColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Same named default, "Blue", as TempoColour, but read from its own key.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Blue")> _
    Public ReadOnly Property AlternativeNoteColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("AlternativeNoteColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' One of three colour entries that default to 224, 224, 224.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("224, 224, 224")> _
    Public ReadOnly Property HiddenColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("HiddenColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' User-scoped Integer with no checks. Whatever the setter receives is saved as is.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("9765271")> _
    Public Property UserPreferences() As Integer
        Get
            Return CType(Me("UserPreferences"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("UserPreferences") = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only. Its default equals SelBlockColour's and HiddenColour's, but it is not linked to
    ''' either.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("224, 224, 224")> _
    Public ReadOnly Property GutterColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("GutterColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Named default "Violet", resolved by ColorConverter to the known colour of that name.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Violet")> _
    Public ReadOnly Property EmphasisColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("EmphasisColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' Named default "DarkOrange", a known colour distinct from the 255, 128, 0 used by MidiColour.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("DarkOrange")> _
    Public ReadOnly Property ExpressionColour() As Global.System.Drawing.Color
        Get
            Return DirectCast(Me("ExpressionColour"), Global.System.Drawing.Color)
        End Get
    End Property

    ''' <summary>
    ''' User-scoped text, returned exactly as stored. This class neither parses nor checks it. Port1
    ''' to Port4 and InportSettings are five independent entries.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Port1Settings() As String
        Get
            Return CType(Me("Port1Settings"), String)
        End Get
        Set(ByVal value As String)
            Me("Port1Settings") = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of the other port entries; setting it changes only its own key.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Port2Settings() As String
        Get
            Return CType(Me("Port2Settings"), String)
        End Get
        Set(ByVal value As String)
            Me("Port2Settings") = value
        End Set
    End Property

    ''' <summary>
    ''' Has the same form as the other port entries; the value is whatever string was last assigned
    ''' or loaded.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Port3Settings() As String
        Get
            Return CType(Me("Port3Settings"), String)
        End Get
        Set(ByVal value As String)
            Me("Port3Settings") = value
        End Set
    End Property

    ''' <summary>
    ''' The last of the four numbered port entries; each is saved separately.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Port4Settings() As String
        Get
            Return CType(Me("Port4Settings"), String)
        End Get
        Set(ByVal value As String)
            Me("Port4Settings") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from the four numbered port entries, and, like them, held only as text.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property InportSettings() As String
        Get
            Return CType(Me("InportSettings"), String)
        End Get
        Set(ByVal value As String)
            Me("InportSettings") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as free text with a default of "ten minutes". No parsing happens here, so the reader
    ''' must cope with any string the user configuration holds.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("ten minutes")> _
    Public Property AutoSaveFrequency() As String
        Get
            Return CType(Me("AutoSaveFrequency"), String)
        End Get
        Set(ByVal value As String)
            Me("AutoSaveFrequency") = value
        End Set
    End Property

    ''' <summary>
    ''' Paired with RegisterCode. They are separate entries, so setting one neither clears nor
    ''' checks the other.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property RegisteredTo() As String
        Get
            Return CType(Me("RegisteredTo"), String)
        End Get
        Set(ByVal value As String)
            Me("RegisteredTo") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped text. Save persists it along with the other user-scoped strings.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property RegisterCode() As String
        Get
            Return CType(Me("RegisterCode"), String)
        End Get
        Set(ByVal value As String)
            Me("RegisterCode") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped Font. FontConverter builds the default from "Microsoft Sans Serif, 72pt",
    ''' reading a family name and an em size in points. Default strings are parsed with the
    ''' invariant culture, so the decimal point in sizes such as 27.75pt stays a full stop whatever
    ''' the user's locale.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Microsoft Sans Serif, 72pt")> _
    Public Property Font1() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font1"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font1") = value
        End Set
    End Property

    ''' <summary>
    ''' Same family as Font1 but half the size, 36 points against 72.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Microsoft Sans Serif, 36pt")> _
    Public Property Font2() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font2"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font2") = value
        End Set
    End Property

    ''' <summary>
    ''' Times New Roman at 36 points. Font3 and Font4 share this default but are stored under
    ''' separate keys.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman, 36pt")> _
    Public Property Font3() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font3"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font3") = value
        End Set
    End Property

    ''' <summary>
    ''' Same default as Font3. A change to one font entry does not carry over to the other.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman, 36pt")> _
    Public Property Font4() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font4"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font4") = value
        End Set
    End Property

    ''' <summary>
    ''' A fractional size: FontConverter reads "27.75pt" as an em size of 27.75 points.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman, 27.75pt")> _
    Public Property Font5() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font5"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font5") = value
        End Set
    End Property

    ''' <summary>
    ''' One of three entries, Font5 to Font7, that share the 27.75-point default.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman, 27.75pt")> _
    Public Property Font6() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font6"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font6") = value
        End Set
    End Property

    ''' <summary>
    ''' Last of the three 27.75-point defaults; each is saved on its own.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman, 27.75pt")> _
    Public Property Font7() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font7"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font7") = value
        End Set
    End Property

    ''' <summary>
    ''' The smallest default size among the eight font entries, 24 points.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Times New Roman, 24pt")> _
    Public Property Font8() As Global.System.Drawing.Font
        Get
            Return CType(Me("Font8"), Global.System.Drawing.Font)
        End Get
        Set(ByVal value As Global.System.Drawing.Font)
            Me("Font8") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped Integer. Hpos1 to Hpos7 are separate entries, and no rule linking them is
    ''' enforced here.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("65533")> _
    Public Property Hpos1() As Integer
        Get
            Return CType(Me("Hpos1"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos1") = value
        End Set
    End Property

    ''' <summary>
    ''' Same default as Hpos1, under its own key.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("65533")> _
    Public Property Hpos2() As Integer
        Get
            Return CType(Me("Hpos2"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos2") = value
        End Set
    End Property

    ''' <summary>
    ''' Its default differs from Hpos1 and Hpos2, and it is stored separately.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("65535")> _
    Public Property Hpos3() As Integer
        Get
            Return CType(Me("Hpos3"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos3") = value
        End Set
    End Property

    ''' <summary>
    ''' Any Int32 written here is saved unchanged.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("65534")> _
    Public Property Hpos4() As Integer
        Get
            Return CType(Me("Hpos4"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos4") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped, with no range check on the setter.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("65532")> _
    Public Property Hpos5() As Integer
        Get
            Return CType(Me("Hpos5"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos5") = value
        End Set
    End Property

    ''' <summary>
    ''' Read and written like the other Hpos entries, through its own key.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("65531")> _
    Public Property Hpos6() As Integer
        Get
            Return CType(Me("Hpos6"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos6") = value
        End Set
    End Property

    ''' <summary>
    ''' The only Hpos entry with a negative default. The Int32 converter accepts the leading minus
    ''' sign, so "-3" parses to -3.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("-3")> _
    Public Property Hpos7() As Integer
        Get
            Return CType(Me("Hpos7"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Hpos7") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped text with the default "#". It is returned as stored; nothing here substitutes a
    ''' page number into it.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("#")> _
    Public Property PageNoText() As String
        Get
            Return CType(Me("PageNoText"), String)
        End Get
        Set(ByVal value As String)
            Me("PageNoText") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped Integer with a default of 84, independent of the run of pitch defaults that
    ''' follows.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("84")> _
    Public Property RestNotePitch() As Integer
        Get
            Return CType(Me("RestNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("RestNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 3, with no bounds check on the setter.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("3")> _
    Public Property HardcopyOffset() As Integer
        Get
            Return CType(Me("HardcopyOffset"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("HardcopyOffset") = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults for DSQNotePitch through SBNotePitch run 36, 37, 38, 39, 40 and 41, one per
    ''' property. Each is its own entry, so editing one does not shift the rest.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("36")> _
    Public Property DSQNotePitch() As Integer
        Get
            Return CType(Me("DSQNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("DSQNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 37, one above DSQNotePitch. Nothing keeps that gap if either is changed.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("37")> _
    Public Property SQNotePitch() As Integer
        Get
            Return CType(Me("SQNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("SQNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 38, the third in the sequence.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("38")> _
    Public Property QNotePitch() As Integer
        Get
            Return CType(Me("QNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("QNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 39, the fourth in the sequence.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("39")> _
    Public Property CNotePitch() As Integer
        Get
            Return CType(Me("CNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("CNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 40, the fifth in the sequence.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("40")> _
    Public Property MNotePitch() As Integer
        Get
            Return CType(Me("MNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' Default 41, the last in the sequence starting at DSQNotePitch.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("41")> _
    Public Property SBNotePitch() As Integer
        Get
            Return CType(Me("SBNotePitch"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("SBNotePitch") = value
        End Set
    End Property

    ''' <summary>
    ''' By default, Lmargin is 20, Rmargin 15, Tmargin 20 and Bmargin 20. The setters accept any
    ''' Int32, including zero and negative numbers.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("20")> _
    Public Property Lmargin() As Integer
        Get
            Return CType(Me("Lmargin"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Lmargin") = value
        End Set
    End Property

    ''' <summary>
    ''' The only margin whose default, 15, differs from the others.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("15")> _
    Public Property Rmargin() As Integer
        Get
            Return CType(Me("Rmargin"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Rmargin") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from Bmargin, even though both default to 20.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("20")> _
    Public Property Tmargin() As Integer
        Get
            Return CType(Me("Tmargin"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Tmargin") = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other margins, it is held in memory after a set and written to the user
    ''' configuration only when Save runs.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("20")> _
    Public Property Bmargin() As Integer
        Get
            Return CType(Me("Bmargin"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("Bmargin") = value
        End Set
    End Property
End Class
