Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module MELRADEXText
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SyncStatusD.MELRADEXText", GetType(MELRADEXText).Assembly)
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
        
        Friend ReadOnly Property _112() As String
            Get
                Return ResourceManager.GetString("112", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2139() As String
            Get
                Return ResourceManager.GetString("2139", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2357() As String
            Get
                Return ResourceManager.GetString("2357", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2810() As String
            Get
                Return ResourceManager.GetString("2810", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2811() As String
            Get
                Return ResourceManager.GetString("2811", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2812() As String
            Get
                Return ResourceManager.GetString("2812", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2813() As String
            Get
                Return ResourceManager.GetString("2813", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2814() As String
            Get
                Return ResourceManager.GetString("2814", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2815() As String
            Get
                Return ResourceManager.GetString("2815", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2816() As String
            Get
                Return ResourceManager.GetString("2816", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2822() As String
            Get
                Return ResourceManager.GetString("2822", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2825() As String
            Get
                Return ResourceManager.GetString("2825", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2829() As String
            Get
                Return ResourceManager.GetString("2829", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2830() As String
            Get
                Return ResourceManager.GetString("2830", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2831() As String
            Get
                Return ResourceManager.GetString("2831", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2836() As String
            Get
                Return ResourceManager.GetString("2836", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2837() As String
            Get
                Return ResourceManager.GetString("2837", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2838() As String
            Get
                Return ResourceManager.GetString("2838", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2839() As String
            Get
                Return ResourceManager.GetString("2839", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2840() As String
            Get
                Return ResourceManager.GetString("2840", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2841() As String
            Get
                Return ResourceManager.GetString("2841", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2872() As String
            Get
                Return ResourceManager.GetString("2872", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _2873() As String
            Get
                Return ResourceManager.GetString("2873", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3352() As String
            Get
                Return ResourceManager.GetString("3352", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3361() As String
            Get
                Return ResourceManager.GetString("3361", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3362() As String
            Get
                Return ResourceManager.GetString("3362", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3372() As String
            Get
                Return ResourceManager.GetString("3372", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3373() As String
            Get
                Return ResourceManager.GetString("3373", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3383() As String
            Get
                Return ResourceManager.GetString("3383", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3384() As String
            Get
                Return ResourceManager.GetString("3384", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3399() As String
            Get
                Return ResourceManager.GetString("3399", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3405() As String
            Get
                Return ResourceManager.GetString("3405", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3406() As String
            Get
                Return ResourceManager.GetString("3406", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3407() As String
            Get
                Return ResourceManager.GetString("3407", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3414() As String
            Get
                Return ResourceManager.GetString("3414", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3416() As String
            Get
                Return ResourceManager.GetString("3416", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3417() As String
            Get
                Return ResourceManager.GetString("3417", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3426() As String
            Get
                Return ResourceManager.GetString("3426", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3427() As String
            Get
                Return ResourceManager.GetString("3427", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3428() As String
            Get
                Return ResourceManager.GetString("3428", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3429() As String
            Get
                Return ResourceManager.GetString("3429", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3430() As String
            Get
                Return ResourceManager.GetString("3430", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3431() As String
            Get
                Return ResourceManager.GetString("3431", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3432() As String
            Get
                Return ResourceManager.GetString("3432", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3434() As String
            Get
                Return ResourceManager.GetString("3434", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3435() As String
            Get
                Return ResourceManager.GetString("3435", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3436() As String
            Get
                Return ResourceManager.GetString("3436", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3437() As String
            Get
                Return ResourceManager.GetString("3437", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3438() As String
            Get
                Return ResourceManager.GetString("3438", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3439() As String
            Get
                Return ResourceManager.GetString("3439", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3441() As String
            Get
                Return ResourceManager.GetString("3441", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3442() As String
            Get
                Return ResourceManager.GetString("3442", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3443() As String
            Get
                Return ResourceManager.GetString("3443", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3654() As String
            Get
                Return ResourceManager.GetString("3654", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3656() As String
            Get
                Return ResourceManager.GetString("3656", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3701() As String
            Get
                Return ResourceManager.GetString("3701", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3704() As String
            Get
                Return ResourceManager.GetString("3704", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3835() As String
            Get
                Return ResourceManager.GetString("3835", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3836() As String
            Get
                Return ResourceManager.GetString("3836", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3837() As String
            Get
                Return ResourceManager.GetString("3837", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3893() As String
            Get
                Return ResourceManager.GetString("3893", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3894() As String
            Get
                Return ResourceManager.GetString("3894", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _3895() As String
            Get
                Return ResourceManager.GetString("3895", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4212() As String
            Get
                Return ResourceManager.GetString("4212", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4380() As String
            Get
                Return ResourceManager.GetString("4380", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4381() As String
            Get
                Return ResourceManager.GetString("4381", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4382() As String
            Get
                Return ResourceManager.GetString("4382", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4383() As String
            Get
                Return ResourceManager.GetString("4383", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4384() As String
            Get
                Return ResourceManager.GetString("4384", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4386() As String
            Get
                Return ResourceManager.GetString("4386", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4387() As String
            Get
                Return ResourceManager.GetString("4387", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4388() As String
            Get
                Return ResourceManager.GetString("4388", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _4389() As String
            Get
                Return ResourceManager.GetString("4389", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
