Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("VBRhapsody.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property AccentsEtc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AccentsEtc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AccentsEtcSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AccentsEtcSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AutoStalks() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AutoStalks", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property AutoStalksSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AutoStalksSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Band() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Band", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property BarlinesAndDynamics() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BarlinesAndDynamics", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property BarlinesAndDynamicsSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BarlinesAndDynamicsSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Blank() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Blank", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Choir() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Choir", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Choir_piano() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Choir_piano", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property ClefsEtc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ClefsEtc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ClefsEtcSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ClefsEtcSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Click1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Click1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Click2() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Click2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CommonSymbols() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CommonSymbols", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property CommonSymbolsSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CommonSymbolsSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Directives() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Directives", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property DirectivesSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DirectivesSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property DownStalks() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DownStalks", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property DownStalksSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DownStalksSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Empty() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Empty", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Expression() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Expression", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ExpressionSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ExpressionSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gchords() As String
            Get
                Return ResourceManager.GetString("gchords", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GreyButton() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("GreyButton", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property GuitarChords() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GuitarChords", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GuitarChordsSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GuitarChordsSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MidiCommand() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MidiCommand", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MidiCommandSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MidiCommandSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Orchestra() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Orchestra", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Piano() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Piano", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property QuickEdit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickEdit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property QuickEditSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickEditSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property RedButton() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("RedButton", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property Rhapsody() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Rhapsody", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SATB() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SATB", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Tempo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tempo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TempoSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TempoSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Text() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Text", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TrillDefinitions() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TrillDefinitions", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TrillDefinitionsSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TrillDefinitionsSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Trills() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Trills", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TrillsSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TrillsSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UpStalks() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UpStalks", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UpStalksSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UpStalksSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Voice_piano() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Voice_piano", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property VoiceChange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VoiceChange", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property VoiceChangeSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VoiceChangeSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Volume() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Volume", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property VolumeSelected() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VolumeSelected", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
