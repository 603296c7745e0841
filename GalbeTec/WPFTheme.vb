Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports DorleTra
Imports Telerik.Windows.Controls

Public Class WPFTheme
    ''' <summary>
    ''' Prefix for the routine names passed to MELRADEX_RoutinePush, so trace entries from this
    ''' class read as "WPFTheme.&lt;method&gt;".
    ''' </summary>
    Private Const ModuleName As String = "WPFTheme"

    ''' <summary>
    ''' Actions for UpdateStatusBar: Add pushes a message, Remove drops an item and everything above
    ''' it, and Replace truncates to an index and overwrites that message. Init has no case of its
    ''' own; it only records the target control and refreshes the display.
    ''' </summary>
    Public Enum StatusBarActions
        MELRADEXStatusBarAdd
        MELRADEXStatusBarRemove
        MELRADEXStatusBarInit
        MELRADEXStatusBarReplace
    End Enum

    ''' <summary>
    ''' Each MELRADEX brush field holds the active value that the Shared properties return. Each
    ''' HighContrast field is an alternative read from the dynamic dictionary, which
    ''' SetApplicationTheme swaps in for the expression_dark theme.
    ''' </summary>
    Private Shared m_MELRADEXBackgroundBrush As Brush 'Blue background color used by the application's main window background
    Private Shared m_HighContrastBackgroundBrush As Brush = Nothing 'Brush to use for background when High Contrast mode turned on
    Private Shared m_MELRADEXForegroundBrush As Brush
    Private Shared m_MELRADEXHorizontalDottedLineBrush As Brush
    Private Shared m_HighContrastHorizontalDottedLineBrush As Brush 'Brush to use for dotted line color when High Contrast mode turned on
    Private Shared m_MELRADEXVerticalSplitterBrush As Brush
    Private Shared m_HighContrastVerticalSplitterBrush As Brush 'Brush to use for splitter color when High Contrast mode turned on
    Private Shared m_MELRADEXHorizontalSplitterBrush As Brush
    Private Shared m_HighContrastHorizontalSplitterBrush As Brush 'Brush to use for splitter color when High Contrast mode turned on
    Private Shared m_MELRADEXBorderBrush As Brush
    Private Shared m_HighContrastBorderBrush As Brush 'Brush to use for border color when High Contrast mode turned on
    Private Shared m_MELRADEXWarningBrush As Brush
    Private Shared m_MELRADEXExceptionBrush As Brush
    ''' <summary>
    ''' Per-instance dictionary loaded from MELRADEXDynamicResources.xaml. It serves both as the
    ''' lookup source for theme brushes and as the place where the chosen brushes are published
    ''' under generic keys. It is merged into the application resources once, so later Remove/Add
    ''' pairs in SetControlToTheme reach elements that reference those keys dynamically.
    ''' </summary>
    Private m_DynRsrcDictionary As New ResourceDictionary

    ''' <summary>
    ''' Worked out on first read and cached in _DefaultTheme: "Office_Blue", or "Windows8" when the
    ''' common object is initialized and IsWin8 is true. If the first read happens before that
    ''' initialization, the cached value stays "Office_Blue" for the rest of the run. The mixed case
    ''' is harmless because every consumer lowercases the name or compares it ignoring case.
    ''' </summary>
    Private Shared ReadOnly Property DefaultTheme As String
        Get
            ' Len returns 0 for Nothing as well as for an empty string, so an unset cache and a
            ' cleared one are treated the same.
            If Len(_DefaultTheme) = 0 Then
                _DefaultTheme = "Office_Blue"
                If melradexCommonSource.IsMELRADEXCommonInitialized AndAlso cMELRADEX.IsWin8() Then _DefaultTheme = "Windows8"
            End If
            Return _DefaultTheme
        End Get
    End Property
    Private Shared _DefaultTheme As String

    ''' <summary>
    ''' Stores clsMELRADEX first, because the trace push and every later cMELRADEX call follow from
    ''' it. The theme list is Shared, so each new instance clears and refills it. Any exception is
    ''' logged and rethrown, and the Finally pops the trace index even when the push itself failed
    ''' and Ndx is still 0.
    ''' </summary>
    Public Sub New(clsMELRADEX As DorleTra.MELRADEXCommon, app As Application, Optional ThemeName As String = "")
        Dim Ndx As Integer
        melradexCommonSource.cMELRADEX = clsMELRADEX
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod.Name, MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            cMELRADEX.TraceDLLVersion()
            ' This sets the strong color on the shared Windows8 palette, so it affects every
            ' control that uses a Windows8 or Windows8Touch theme, not only those themed by this
            ' class.
            Windows8Palette.Palette.StrongColor = Colors.Black 'See UICulture ACC lookup table for Windows8 themes

            'Ensure this list matches those in Change Theme dialog
            m_Themes.Clear()
            m_Themes.Add("", MELRADEX_Msg(4840)) 'application default
            m_Themes.Add("expression_dark", MELRADEX_Msg(4842)) 'High Contrast
            m_Themes.Add("office_black", MELRADEX_Msg(4844))
            m_Themes.Add("office_blue", MELRADEX_Msg(4846))
            m_Themes.Add("office_silver", MELRADEX_Msg(4848))
            m_Themes.Add("summer", MELRADEX_Msg(5685))
            m_Themes.Add("transparent", MELRADEX_Msg(5686))
            m_Themes.Add("vista", "Vista")
            m_Themes.Add("windows7", "Windows 7")
            m_Themes.Add("windows8", "Windows 8")
            m_Themes.Add("windows8touch", "Windows 8 Touch")

            'Setup dynamic resource dictionary
            InitializeResourceDictionary(app, ThemeName)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)>
    Public Shared Sub DoEvents()
        'Allows forms to update while loop is processing
        Dim dispatchFrame As DispatcherFrame = Nothing
        dispatchFrame = New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                                                 New DispatcherOperationCallback(AddressOf ExitFrame), dispatchFrame)
        Dispatcher.PushFrame(dispatchFrame)

    End Sub
    Private Shared Function ExitFrame(ByVal f As Object) As Object
        CType(f, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the shared dictionary itself, so any change a caller makes to it changes the list
    ''' that SaveThemeChange validates against.
    ''' </summary>
    Public Shared ReadOnly Property Themes As SortedDictionary(Of String, String)
        Get
            Return m_Themes
        End Get
    End Property
    ''' <summary>
    ''' Sorted by key, ignoring case, so a consumer enumerating it gets the empty default key first
    ''' and the rest in alphabetical order.
    ''' </summary>
    Private Shared m_Themes As New SortedDictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Compares the effective ThemeName, which falls back to DefaultTheme. It is therefore true
    ''' both when no theme is stored and when the stored name equals the default in any casing.
    ''' </summary>
    Public Shared ReadOnly Property IsDefaultTheme As Boolean
        Get
            Return ThemeName.Equals(DefaultTheme, StringComparison.InvariantCultureIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' When nothing is stored, the getter writes DefaultTheme into _ThemeName. After
    ''' SaveThemeChange clears _ThemeName, the next read recomputes it from the cached default.
    ''' </summary>
    Public Shared ReadOnly Property ThemeName As String
        Get
            If Len(_ThemeName) = 0 Then _ThemeName = DefaultTheme
            Return _ThemeName
        End Get
    End Property
    Private Shared _ThemeName As String

    Public Shared ReadOnly Property MELRADEXBackgroundBrush As Brush
        Get
            Return m_MELRADEXBackgroundBrush
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXForegroundBrush As Brush
        Get
            Return m_MELRADEXForegroundBrush
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXWarningBrush As Brush
        Get
            Return m_MELRADEXWarningBrush
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXExceptionBrush As Brush
        Get
            Return m_MELRADEXExceptionBrush
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXHorizontalDottedLineBrush As Brush
        Get
            Return m_MELRADEXHorizontalDottedLineBrush
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXSplitterBrush As Brush
        Get
            Return m_MELRADEXVerticalSplitterBrush ' default to vertical splitter function
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXHorizontalSplitterBrush As Brush
        Get
            Return m_MELRADEXHorizontalSplitterBrush
        End Get
    End Property
    Public Shared ReadOnly Property MELRADEXBorderBrush As Brush
        Get
            Return m_MELRADEXBorderBrush
        End Get
    End Property
    ''' <summary>
    ''' An explicit ThemeName wins; otherwise the "Theme" value under the product's Options key is
    ''' used. If that key does not exist, _ThemeName keeps whatever an earlier instance left. Errors
    ''' are logged but not rethrown, so the constructor carries on with whatever brushes were
    ''' assigned before the failure.
    ''' </summary>
    Private Sub InitializeResourceDictionary(app As Application, Optional ThemeName As String = "")
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".InitializeResourceDictionary", MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            If Len(ThemeName) > 0 Then
                _ThemeName = ThemeName
            Else
                'Get current theme from registry
                Dim pRegKey As RegistryKey = Nothing
                pRegKey = Registry.CurrentUser.OpenSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Options", False)
                If Not (pRegKey Is Nothing) Then
                    ' A stored empty string, or a missing value (defaulted to ""), leaves
                    ' ThemeName to fall back to DefaultTheme on its next read.
                    _ThemeName = pRegKey.GetValue("Theme", "")
                    pRegKey.Close()
                    pRegKey = Nothing
                End If
            End If
            ' Without an application, nothing after this point runs. The brush fields keep their
            ' previous Shared values (Nothing on first use) and no Telerik application theme is
            ' set. Exit Try still passes through the Finally that pops the trace.
            If app Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring setting brushes since we cannot access resource dictionaries because App=Nothing. ", True, True)
                Exit Try 'nothing more we can do
            End If

            'Get brush resource theme values
            m_DynRsrcDictionary.Source = New Uri("pack://application:,,,/GalbeTec;component/MELRADEXDynamicResources.xaml", UriKind.RelativeOrAbsolute)
            ' The static resources are added only when the application has no merged dictionaries
            ' at all. A second instance, or an application that has already merged its own
            ' dictionaries, skips this step.
            If app.Resources.MergedDictionaries.Count = 0 Then
                Dim rsrcStatic As ResourceDictionary = New ResourceDictionary()
                rsrcStatic.Source = New Uri("pack://application:,,,/GalbeTec;component/MELRADEXStaticResources.xaml")
                app.Resources.MergedDictionaries.Add(rsrcStatic)
            End If
            ' The ResourceDictionary indexer returns Nothing for a missing key instead of
            ' throwing, so a missing key just leaves that field Nothing. The fallback below runs
            ' only when some lookup or cast throws, and it then replaces all twelve brushes,
            ' including those that loaded.
            Try
                m_MELRADEXBackgroundBrush = CType(m_DynRsrcDictionary("MELRADEXBlueBackgroundBrush"), Brush)
                m_HighContrastBackgroundBrush = CType(m_DynRsrcDictionary("MELRADEXHighContrastBackground"), Brush)
                m_MELRADEXHorizontalDottedLineBrush = CType(m_DynRsrcDictionary("MELRADEXHorizontalDottedLineDarkBrush"), Brush)
                m_HighContrastHorizontalDottedLineBrush = CType(m_DynRsrcDictionary("MELRADEXHorizontalDottedLineLightBrush"), Brush)
                m_MELRADEXVerticalSplitterBrush = CType(m_DynRsrcDictionary("MELRADEXVerticalSplitterDarkBrush"), Brush)
                m_HighContrastVerticalSplitterBrush = CType(m_DynRsrcDictionary("MELRADEXVerticalSplitterLightBrush"), Brush)
                m_MELRADEXHorizontalSplitterBrush = CType(m_DynRsrcDictionary("MELRADEXHorizontalSplitterDarkBrush"), Brush)
                m_HighContrastHorizontalSplitterBrush = CType(m_DynRsrcDictionary("MELRADEXHorizontalSplitterLightBrush"), Brush)
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderDfltBrush"), Brush)
                m_HighContrastBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderDarkBrush"), Brush)
                m_MELRADEXWarningBrush = CType(m_DynRsrcDictionary("MELRADEXWarningBrush"), Brush)
                m_MELRADEXExceptionBrush = CType(m_DynRsrcDictionary("MELRADEXExceptionBrush"), Brush)
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex, "", "")
                ' The fallback pairs a dark normal brush with a light high-contrast brush for the
                ' dotted lines, splitters and borders, so the expression_dark swap in
                ' SetApplicationTheme still gives contrasting colors.
                m_MELRADEXBackgroundBrush = New SolidColorBrush(Color.FromArgb(&HFF, &HD6, &HDF, &HE3))
                m_HighContrastBackgroundBrush = New SolidColorBrush(Color.FromArgb(&HFF, &H1E, &H1E, &H1E))
                m_MELRADEXHorizontalDottedLineBrush = New SolidColorBrush(Colors.Black)
                m_HighContrastHorizontalDottedLineBrush = New SolidColorBrush(Colors.White)
                m_MELRADEXVerticalSplitterBrush = New SolidColorBrush(Colors.Black)
                m_HighContrastVerticalSplitterBrush = New SolidColorBrush(Colors.White)
                m_MELRADEXHorizontalSplitterBrush = New SolidColorBrush(Colors.Black)
                m_HighContrastHorizontalSplitterBrush = New SolidColorBrush(Colors.White)
                m_MELRADEXBorderBrush = New SolidColorBrush(Colors.Black)
                m_HighContrastBorderBrush = New SolidColorBrush(Colors.White)
                m_MELRADEXWarningBrush = New SolidColorBrush(Colors.LightPink)
                m_MELRADEXExceptionBrush = New SolidColorBrush(Color.FromRgb(&HFE, &HF5, &H93))
            End Try

            ' Only the expression_dark case in SetApplicationTheme assigns a foreground. For any
            ' other theme it stays Nothing, which SetControlToTheme and SetPanelToTheme read as
            ' "leave text colors alone".
            m_MELRADEXForegroundBrush = Nothing
            ' The system high-contrast setting overrides both the passed and the stored theme, but
            ' only in memory; the registry value is left as it is.
            If SystemParameters.HighContrast Then _ThemeName = "Expression_Dark" 'special color theme for high contrast mode
            ' This must run after the lookups and before the entries are published, so the
            ' published values already carry the theme's overrides.
            SetApplicationTheme()
            ' Add throws if the key already exists, so the XAML must not define any of these
            ' generic keys. If it does, the outer Catch logs the error and the dictionary is never
            ' merged.
            m_DynRsrcDictionary.Add("MELRADEXBackgroundBrush", m_MELRADEXBackgroundBrush)
            ' The clone keeps the 0.56 opacity from changing the shared background brush. Clone
            ' also returns an unfrozen copy, so Opacity can be set even when the source brush is
            ' frozen.
            Dim MELRADEXBusyBackgroundBrush As Brush = m_MELRADEXBackgroundBrush.Clone
            MELRADEXBusyBackgroundBrush.Opacity = 0.56
            m_DynRsrcDictionary.Add("MELRADEXBusyBackgroundBrush", MELRADEXBusyBackgroundBrush)
            m_DynRsrcDictionary.Add("MELRADEXForegroundBrush", m_MELRADEXForegroundBrush)
            m_DynRsrcDictionary.Add("MELRADEXHorizontalDottedLineBrush", m_MELRADEXHorizontalDottedLineBrush)
            m_DynRsrcDictionary.Add("MELRADEXVerticalSplitterBrush", m_MELRADEXVerticalSplitterBrush)
            m_DynRsrcDictionary.Add("MELRADEXHorizontalSplitterBrush", m_MELRADEXHorizontalSplitterBrush)
            m_DynRsrcDictionary.Add("MELRADEXBorderBrush", m_MELRADEXBorderBrush)
            ' These two keys come from the loaded XAML, since they were read above, so Add would
            ' throw. The indexer overwrites them with whatever the theme chose, for example the
            ' dark variants under expression_dark.
            m_DynRsrcDictionary("MELRADEXWarningBrush") = m_MELRADEXWarningBrush
            m_DynRsrcDictionary("MELRADEXExceptionBrush") = m_MELRADEXExceptionBrush
            ' Merging last publishes every entry at once. It happens only when all the steps above
            ' succeeded.
            app.Resources.MergedDictionaries.Add(m_DynRsrcDictionary)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the Telerik application-wide theme and overrides only some brush fields for each theme;
    ''' fields a case does not touch keep their earlier values, which is why SaveThemeChange resets
    ''' them first. A name that matches no case leaves both the Telerik theme and the brushes
    ''' unchanged.
    ''' </summary>
    Private Sub SetApplicationTheme()
        Select Case ThemeName.ToLower
            ' The one case that replaces every brush: it swaps in all the high-contrast fields,
            ' sets a fixed light-on-dark foreground, and reads the dark warning and exception
            ' variants from the dictionary.
            Case "expression_dark"
                StyleManager.ApplicationTheme = New Expression_DarkTheme()
                m_MELRADEXBackgroundBrush = m_HighContrastBackgroundBrush
                m_MELRADEXForegroundBrush = New SolidColorBrush(Color.FromArgb(&HFF, &HDD, &HDD, &HDD))
                m_MELRADEXHorizontalDottedLineBrush = m_HighContrastHorizontalDottedLineBrush
                m_MELRADEXVerticalSplitterBrush = m_HighContrastVerticalSplitterBrush
                m_MELRADEXHorizontalSplitterBrush = m_HighContrastHorizontalSplitterBrush
                m_MELRADEXBorderBrush = m_HighContrastBorderBrush
                m_MELRADEXWarningBrush = CType(m_DynRsrcDictionary("MELRADEXWarningDarkBrush"), Brush)
                m_MELRADEXExceptionBrush = CType(m_DynRsrcDictionary("MELRADEXExceptionDarkBrush"), Brush)
            Case "office_black"
                StyleManager.ApplicationTheme = New Office_BlackTheme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderOfficeBrush"), Brush)
            Case "office_blue"
                StyleManager.ApplicationTheme = New Office_BlueTheme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderOfficeBrush"), Brush)
            Case "office_silver"
                StyleManager.ApplicationTheme = New Office_SilverTheme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderOfficeBrush"), Brush)
            Case "summer"
                StyleManager.ApplicationTheme = New SummerTheme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderOfficeBrush"), Brush)
            ' Transparent changes only the background and keeps the default border brush, unlike
            ' the Office and Summer themes, which switch the border.
            Case "transparent"
                StyleManager.ApplicationTheme = New TransparentTheme()
                m_MELRADEXBackgroundBrush = CType(m_DynRsrcDictionary("MELRADEXTransBackgroundBrush"), Brush)
            Case "vista"
                StyleManager.ApplicationTheme = New VistaTheme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderVistaBrush"), Brush)
            Case "windows7"
                StyleManager.ApplicationTheme = New Windows7Theme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderWin7Brush"), Brush)
            Case "windows8"
                StyleManager.ApplicationTheme = New Windows8Theme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderWin7Brush"), Brush)
            Case "windows8touch"
                StyleManager.ApplicationTheme = New Windows8TouchTheme()
                m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderWin7Brush"), Brush)
        End Select
    End Sub

    ''' <summary>
    ''' A per-control theme is set only for expression_dark; under every other theme the grid relies
    ''' on StyleManager.ApplicationTheme. Errors are logged and rethrown to the caller.
    ''' </summary>
    Public Sub SetRadGridviewTheme(RadGrid As Telerik.Windows.Controls.RadGridView)
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetRadGridviewTheme", MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            Select Case ThemeName.ToLower
                Case "expression_dark"
                    StyleManager.SetTheme(RadGrid, New Expression_DarkTheme())
            End Select
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the stored foreground, which is Nothing unless the theme is expression_dark or
    ''' SetControlToTheme supplied one. With Nothing, only the Telerik theme is applied.
    ''' </summary>
    Public Sub SetNonRadControlToTheme(Ctl As Control)
        SetNonRadControlToTheme(Ctl, m_MELRADEXForegroundBrush)
    End Sub

    ''' <summary>
    ''' Sets a per-element Telerik theme that matches ThemeName, then sets the foreground only on a
    ''' Label or TextBlock. Other element types, such as TextBox or ListBox, get just the theme. An
    ''' unknown theme name sets no theme but still applies the foreground.
    ''' </summary>
    Public Sub SetNonRadControlToTheme(Element As DependencyObject, ForegroundBrush As Brush)
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetNonRadControlToTheme", MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            'select current theme
            Select Case ThemeName.ToLower
                Case "expression_dark"
                    StyleManager.SetTheme(Element, New Expression_DarkTheme())
                Case "office_black"
                    StyleManager.SetTheme(Element, New Office_BlackTheme())
                Case "office_blue"
                    StyleManager.SetTheme(Element, New Office_BlueTheme())
                Case "office_silver"
                    StyleManager.SetTheme(Element, New Office_SilverTheme())
                Case "summer"
                    StyleManager.SetTheme(Element, New SummerTheme())
                Case "transparent"
                    StyleManager.SetTheme(Element, New TransparentTheme())
                Case "vista"
                    StyleManager.SetTheme(Element, New VistaTheme())
                Case "windows7"
                    StyleManager.SetTheme(Element, New Windows7Theme())
                Case "windows8"
                    StyleManager.SetTheme(Element, New Windows8Theme())
                Case "windows8touch"
                    StyleManager.SetTheme(Element, New Windows8TouchTheme())
            End Select
            If ForegroundBrush IsNot Nothing Then
                If TypeOf Element Is Label Then
                    CType(Element, Label).Foreground = ForegroundBrush
                ElseIf TypeOf Element Is TextBlock Then
                    CType(Element, TextBlock).Foreground = ForegroundBrush
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    ''' <summary>
    ''' Passes no brushes, so the window gets the currently stored background and foreground, and
    ''' its child controls are left untouched.
    ''' </summary>
    Public Sub SetWindowToTheme(Window As Control)
        SetControlToTheme(Window, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A non-Nothing brush replaces both the Shared field and the published dictionary entry, so it
    ''' changes every dynamically bound element and every later themed call, not just Ctl. Errors
    ''' are logged and not rethrown.
    ''' </summary>
    Public Sub SetControlToTheme(
       Ctl As Control,
       ForegroundBrush As Brush,
       BackgroundBrush As Brush,
       BorderBrush As Brush,
Optional AlterContents As Boolean = False)
        Dim ndx As Integer
        Try
            ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetControlToTheme", MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            If ForegroundBrush IsNot Nothing Then
                m_MELRADEXForegroundBrush = ForegroundBrush
                ' Remove comes before Add because Add throws on an existing key; Remove on a
                ' missing key does nothing.
                m_DynRsrcDictionary.Remove("MELRADEXForegroundBrush")
                m_DynRsrcDictionary.Add("MELRADEXForegroundBrush", m_MELRADEXForegroundBrush)
            End If
            If BackgroundBrush IsNot Nothing Then
                m_MELRADEXBackgroundBrush = BackgroundBrush
                m_DynRsrcDictionary.Remove("MELRADEXBackgroundBrush")
                m_DynRsrcDictionary.Add("MELRADEXBackgroundBrush", BackgroundBrush)
            End If
            If BorderBrush IsNot Nothing Then
                m_MELRADEXBorderBrush = BorderBrush
                m_DynRsrcDictionary.Remove("MELRADEXBorderBrush")
                m_DynRsrcDictionary.Add("MELRADEXBorderBrush", m_MELRADEXBorderBrush)
            End If

            ' The background is assigned unconditionally. If the stored background is Nothing,
            ' this clears any local background on Ctl.
            Ctl.Background = m_MELRADEXBackgroundBrush
            If m_MELRADEXForegroundBrush IsNot Nothing Then
                Ctl.Foreground = m_MELRADEXForegroundBrush
                ' Children are themed only when a foreground exists and AlterContents is set. Each
                ' of the five listed types found by ChildrenOfType goes through the one-argument
                ' overload, which now sees the non-Nothing foreground. Only the Label children
                ' receive that foreground, while the other four types get just the Telerik theme.
                If AlterContents Then
                    'Change text items to theme colors as well
                    For Each tb In Ctl.ChildrenOfType(Of TextBox)()
                        SetNonRadControlToTheme(tb)
                    Next
                    For Each pw In Ctl.ChildrenOfType(Of PasswordBox)()
                        SetNonRadControlToTheme(pw)
                    Next
                    For Each lbl In Ctl.ChildrenOfType(Of Label)()
                        SetNonRadControlToTheme(lbl)
                    Next
                    For Each lv In Ctl.ChildrenOfType(Of ListView)()
                        SetNonRadControlToTheme(lv)
                    Next
                    For Each lv As ListBox In Ctl.ChildrenOfType(Of ListBox)()
                        SetNonRadControlToTheme(lv)
                    Next
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ndx)
        End Try
    End Sub

    ''' <summary>
    ''' Brushes left as Nothing fall back to the stored values, and every option is passed unchanged
    ''' into nested panels, so DoPanel colors their backgrounds too. If no foreground exists, only
    ''' the optional panel background changes.
    ''' </summary>
    Public Sub SetPanelToTheme(
       CtlPanel As Panel,
Optional ForegroundBrush As Brush = Nothing,
Optional BackgroundBrush As Brush = Nothing,
Optional BorderBrush As Brush = Nothing,
Optional DoToggleButton As Boolean = True,
Optional DoTextBox As Boolean = True,
Optional DoPanel As Boolean = False)
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetPanelToTheme", MELRADEXCommon.TraceLevel.TraceLevelProcedure)

            If ForegroundBrush Is Nothing Then ForegroundBrush = m_MELRADEXForegroundBrush 'use default theme values
            If BackgroundBrush Is Nothing Then BackgroundBrush = m_MELRADEXBackgroundBrush
            If BorderBrush Is Nothing Then BorderBrush = m_MELRADEXBorderBrush

            If DoPanel Then CtlPanel.Background = BackgroundBrush

            If ForegroundBrush IsNot Nothing Then
                For Each ctl In CtlPanel.Children
                    ' Labels and TextBlocks are always themed; TextBox, PasswordBox, ListView and
                    ' ListBox only with DoTextBox; ToggleButton and its subclasses only with
                    ' DoToggleButton. Only direct Children of panels are examined, so in
                    ' StackPanel > Border > TextBlock the TextBlock is skipped, because Border is
                    ' not a Panel.
                    If TypeOf ctl Is Label OrElse TypeOf ctl Is TextBlock OrElse
                       (DoTextBox AndAlso TypeOf ctl Is TextBox OrElse
                        DoTextBox AndAlso TypeOf ctl Is PasswordBox OrElse
                        DoTextBox AndAlso TypeOf ctl Is ListView OrElse
                        DoTextBox AndAlso TypeOf ctl Is ListBox OrElse
                        DoToggleButton AndAlso TypeOf ctl Is System.Windows.Controls.Primitives.ToggleButton) Then
                        SetNonRadControlToTheme(ctl, ForegroundBrush)
                    ElseIf TypeOf ctl Is Panel Then
                        SetPanelToTheme(CType(ctl, Panel), ForegroundBrush, BackgroundBrush, BorderBrush, DoToggleButton, DoTextBox, DoPanel)
                    End If
                Next
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    ''' <summary>
    ''' An empty name means "back to default": nothing happens if the theme is already the default;
    ''' otherwise _ThemeName is cleared so ThemeName recomputes it. A non-empty name must be a key
    ''' of the theme list, and a name equal to the current theme ignoring case changes nothing. For
    ''' example, SaveThemeChange("OFFICE_BLUE") while on Office_Blue returns without writing the
    ''' registry.
    ''' </summary>
    Public Sub SaveThemeChange(NewThemeName As String)
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveThemeChange", MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            If Len(NewThemeName) = 0 Then
                If IsDefaultTheme Then Exit Try 'ok, nothing to do
                _ThemeName = ""
            Else
                If Not m_Themes.ContainsKey(NewThemeName) Then
                    Throw New ApplicationException(String.Format("Theme name '{0}' is not recognized. ", NewThemeName))
                End If
                If NewThemeName.Equals(ThemeName, StringComparison.InvariantCultureIgnoreCase) Then Exit Try 'ok, nothing to do
                _ThemeName = NewThemeName
            End If
            Dim pRegKey As RegistryKey = Nothing
            ' The key is opened for writing and created if missing. If creation also returns
            ' Nothing, error 1010 is attached and raised, which the Catch logs and rethrows.
            pRegKey = Registry.CurrentUser.OpenSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Options", True)
            If (pRegKey Is Nothing) Then
                pRegKey = Registry.CurrentUser.CreateSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Options")
                If pRegKey Is Nothing Then
                    cMELRADEX.MELRADEX_ErrAttach(1010, MELRADEX_Msg(2872) & cMELRADEX.ProductRegBaseKeyWithVer & "\Options", True, False, -1, False, 0, 0, Nothing, "")
                    cMELRADEX.MELRADEX_ErrRaise()
                End If
            End If
            ' The name is stored exactly as passed, so the default is saved as an empty string and
            ' InitializeResourceDictionary reads it back as "use DefaultTheme".
            pRegKey.SetValue("Theme", NewThemeName)
            pRegKey.Close()
            pRegKey = Nothing
            ' SetApplicationTheme sets only some brush fields, so all go back first to the start's
            ' values in the dictionary (warning and exception as the start's theme left them there);
            ' then it reapplies the Telerik application theme and the new theme's brushes. Entries
            ' already in the resource dictionary are not replaced here.
            m_MELRADEXBackgroundBrush = CType(m_DynRsrcDictionary("MELRADEXBlueBackgroundBrush"), Brush)
            m_MELRADEXForegroundBrush = Nothing
            m_MELRADEXHorizontalDottedLineBrush = CType(m_DynRsrcDictionary("MELRADEXHorizontalDottedLineDarkBrush"), Brush)
            m_MELRADEXVerticalSplitterBrush = CType(m_DynRsrcDictionary("MELRADEXVerticalSplitterDarkBrush"), Brush)
            m_MELRADEXHorizontalSplitterBrush = CType(m_DynRsrcDictionary("MELRADEXHorizontalSplitterDarkBrush"), Brush)
            m_MELRADEXBorderBrush = CType(m_DynRsrcDictionary("MELRADEXBorderDfltBrush"), Brush)
            m_MELRADEXWarningBrush = CType(m_DynRsrcDictionary("MELRADEXWarningBrush"), Brush)
            m_MELRADEXExceptionBrush = CType(m_DynRsrcDictionary("MELRADEXExceptionBrush"), Brush)
            ' Only the Telerik application theme and the Shared fields change here. Elements
            ' already given a theme through StyleManager.SetTheme keep it until the Set…ToTheme
            ' methods run again.
            SetApplicationTheme()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    ''' <summary>
    ''' The three arrays run in parallel: slot 0 is the base entry and slots 1..NumStatusItems are
    ''' pushed items. MousePointerStack(i) holds the override cursor that was in effect before item
    ''' i was pushed. StatusMsgControl and ParentWindow are the ones given on the latest call that
    ''' passed a control.
    ''' </summary>
    Dim StatusItems() As String
    Dim MousePointerStack() As Cursor
    Dim SplashFormStack() As Boolean
    Dim NumStatusItems As Integer
    Dim StatusMsgControl As TextBlock
    Dim ParentWindow As ContentControl

    ''' <summary>
    ''' Returns the new NumStatusItems, which callers pass back as StatusIndex for Remove or
    ''' Replace. Example: the base plus "Loading" is item 1; Add "Saving" returns 2; Remove with 2
    ''' restores the cursor saved when "Saving" was pushed, leaves 1, and shows "Loading".
    ''' </summary>
    Public Function UpdateStatusBar(Action As StatusBarActions,
Optional StatusMsg As String = "",
Optional StatusIndex As Integer = -1,
Optional ByVal MousePointer As Cursor = Nothing,
Optional StatusMsgControl As TextBlock = Nothing,
Optional ByVal ParentWindow As ContentControl = Nothing,
Optional IgnoreIfOthers As Boolean = False) As Integer
        Dim Ndx As Integer
        Dim Cnt As Integer
        UpdateStatusBar = 0
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".UpdateStatusBar", MELRADEXCommon.TraceLevel.TraceLevelProcedure)

            ' ReDim(5) gives six slots, 0 to 5. This reset runs again whenever the count is back
            ' to 0 and no control has ever been given.
            If NumStatusItems = 0 AndAlso Me.StatusMsgControl Is Nothing Then
                'initialize for NumStatusItems = 0 (since first call to this routine will establish values)
                'SplashForm not initialized yet (not available from within this module)
                ReDim StatusItems(5)
                ReDim MousePointerStack(5)
                ReDim SplashFormStack(5)
                StatusItems(0) = MELRADEX_Msg(356) 'Initialization
                MousePointerStack(0) = Nothing 'No mouse change
                SplashFormStack(0) = True 'Keep the splash form active
            End If
            ' A control passed on any call replaces the remembered one, and ParentWindow is
            ' replaced at the same time even when the caller passed Nothing for it.
            If StatusMsgControl IsNot Nothing Then
                'initialize
                Me.StatusMsgControl = StatusMsgControl
                Me.ParentWindow = ParentWindow
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Action={0}, IgnoreIfOthers={1}, StatusIndex={2}, StatusMsg={3}",
                  Action.ToString, IgnoreIfOthers.ToString, StatusIndex, StatusMsg), True, True)
                If MousePointer IsNot Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MousePointer={0}", MousePointer.ToString), True, True)
                End If
            End If

            ' MELRADEXStatusBarInit has no case of its own. It only does the shared setup above
            ' and the display refresh below.
            Select Case Action
                Case StatusBarActions.MELRADEXStatusBarAdd
                    ' Exit Try skips the display refresh, and the function returns 0 because Cnt
                    ' has not been assigned yet.
                    If IgnoreIfOthers AndAlso NumStatusItems > 0 Then Exit Try 'Abort - do not add new status item if others are reported
                    ' The arrays grow once the count reaches the upper bound, so slot
                    ' NumStatusItems+1 exists before the increment. Example: upper bound 5 with 5
                    ' items grows them before item 6 is written.
                    If NumStatusItems >= UBound(StatusItems) Then
                        'Expand for more...
                        ReDim Preserve StatusItems(UBound(StatusItems) + 5)
                        ReDim Preserve MousePointerStack(UBound(StatusItems) + 5)
                        ReDim Preserve SplashFormStack(UBound(StatusItems) + 5)
                    End If

                    NumStatusItems += 1

                    StatusItems(NumStatusItems) = StatusMsg 'Actual status message
                    ' The current override cursor is saved before MousePointer replaces it, so a
                    ' later Remove of this item restores it.
                    MousePointerStack(NumStatusItems) = System.Windows.Input.Mouse.OverrideCursor
                    If MousePointer IsNot Nothing Then System.Windows.Input.Mouse.OverrideCursor = MousePointer
                    If Me.ParentWindow Is Nothing Then
                        SplashFormStack(NumStatusItems) = True
                    Else
                        SplashFormStack(NumStatusItems) = Me.ParentWindow.IsEnabled
                    End If

                Case StatusBarActions.MELRADEXStatusBarRemove
                    ' When a message is given without a positive index, the search finds the first
                    ' match above the base. If nothing matches, the loop leaves StatusIndex at
                    ' NumStatusItems+1 and the range check below ignores it. Example: 3 items and
                    ' no match gives 4, so nothing is removed.
                    If StatusIndex = 0 AndAlso Len(StatusMsg) = 0 Then Exit Try 'index 0 always stays on stack
                    If StatusIndex <= 0 AndAlso Len(StatusMsg) > 0 Then
                        'Retrieve index of status item
                        For StatusIndex = 1 To NumStatusItems
                            If StatusItems(StatusIndex) = StatusMsg Then Exit For
                        Next StatusIndex
                    End If
                    If StatusIndex = -1 Then StatusIndex = NumStatusItems 'default to last active item
                    If StatusIndex <= NumStatusItems AndAlso StatusIndex > 0 Then
                        'Restore cursor
                        System.Windows.Input.Mouse.OverrideCursor = MousePointerStack(StatusIndex)
                        ' Removing an item also discards every item pushed after it.
                        NumStatusItems = StatusIndex - 1
                    End If
                ' With a valid index, the stack is cut back to that item and its saved cursor is
                ' restored before the message is overwritten. With any other index, including the
                ' default -1, the top item is overwritten, which is the base entry when nothing is
                ' pushed. If MousePointer is given after a valid index, the slot receives the
                ' cursor just restored, so it still holds the pre-item cursor.
                Case StatusBarActions.MELRADEXStatusBarReplace
                    If StatusIndex <= NumStatusItems AndAlso StatusIndex > 0 Then
                        'Restore cursor
                        System.Windows.Input.Mouse.OverrideCursor = MousePointerStack(StatusIndex)
                        NumStatusItems = StatusIndex
                    End If
                    StatusItems(NumStatusItems) = StatusMsg 'Actual status message
                    If MousePointer IsNot Nothing Then
                        MousePointerStack(NumStatusItems) = System.Windows.Input.Mouse.OverrideCursor
                        System.Windows.Input.Mouse.OverrideCursor = MousePointer
                    End If

            End Select
            ' The top item's text is shown. The parent window is disabled while the override
            ' cursor is Cursors.Wait and enabled again for any other cursor, or when none is set.
            If Me.StatusMsgControl IsNot Nothing Then
                'any status updates define window inactive
                If NumStatusItems >= 0 Then Me.StatusMsgControl.Text = StatusItems(NumStatusItems)
                If Me.ParentWindow IsNot Nothing Then
                    If System.Windows.Input.Mouse.OverrideCursor IsNot Nothing AndAlso System.Windows.Input.Mouse.OverrideCursor.Equals(Cursors.Wait) Then
                        If Me.ParentWindow.IsEnabled Then Me.ParentWindow.IsEnabled = False
                    Else
                        If Not Me.ParentWindow.IsEnabled Then Me.ParentWindow.IsEnabled = True
                    End If
                End If
            End If
            Cnt = NumStatusItems
            cMELRADEX.cMELRADEXLog.InsertMsg("New NumStatusItems=" & NumStatusItems & " (index value returned)", True, True)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
        Return Cnt
    End Function

    ''' <summary>
    ''' When there is no visible owner, or the caller is on a thread that does not own it, the alert
    ''' runs synchronously through Application.Current.Dispatcher.Invoke. Any failure, including a
    ''' missing Application.Current, falls back to MsgBox, and a failure of MsgBox is swallowed.
    ''' </summary>
    Public Sub DisplayAlert(
       Message As String,
Optional Owner As ContentControl = Nothing,
Optional IconContent As Object = Nothing,
Optional DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner,
Optional Header As String = Nothing,
Optional Width As Integer = 400
   )
        'Displays a message in a Radalert
        Try
            Owner = FindOwnerWindow(Owner)
            If Owner Is Nothing OrElse Not Owner.Dispatcher.CheckAccess() Then
                'If invoked from another thread, invoke on this thread (prevents exception "The calling thread cannot access this object because a different thread owns it")
                System.Windows.Application.Current.Dispatcher.Invoke(Sub() DisplayAlertInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width))
            Else
                DisplayAlertInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Try
                cMELRADEX.cMELRADEXLog.InsertMsg("DisplayAlert via MsgBox: " & Message, True, True)
                MsgBox(Message, MsgBoxStyle.Exclamation)
            Catch exMb As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The message sits in a wrapping TextBlock inside a vertically scrolling viewer. Its height is
    ''' capped at the owner screen's working area minus 100, or the primary screen's minus 300 when
    ''' there is no owner. An empty Header becomes the product name. Errors are logged and not
    ''' rethrown.
    ''' </summary>
    Private Sub DisplayAlertInternal(
       Message As String,
Optional Owner As ContentControl = Nothing,
Optional IconContent As Object = Nothing,
Optional DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner,
Optional Header As String = Nothing,
Optional Width As Integer = 400
   )
        'Displays a message in a Radalert
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DisplayAlert", MELRADEXCommon.TraceLevel.TraceLevelMethodArgs)
            cMELRADEX.cMELRADEXLog.InsertMsg("DisplayAlert: " & Message, True, True)
            If Len(Header) = 0 Then Header = cMELRADEX.ProductName
            Owner = FindOwnerWindow(Owner)
            Dim txtBlk As New TextBlock
            Dim scrView As New ScrollViewer
            With scrView
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                If Owner IsNot Nothing Then
                    .MaxHeight = WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 100
                Else
                    .MaxHeight = WPFScreen.Primary.WorkingArea.Height - 300
                End If
                txtBlk.Margin = New Thickness(10)
                txtBlk.TextWrapping = TextWrapping.Wrap
                txtBlk.Text = Message
                txtBlk.MaxWidth = 230
                .Content = txtBlk
            End With
            Dim AlertParams As New DialogParameters
            With AlertParams
                .Content = scrView
                .DialogStartupLocation = DialogStartupLocation
                .Header = Header
                .IconContent = IconContent 'use default icon
                ' The modal overlay uses the application background, except under expression_dark,
                ' where Telerik's own default is kept.
                If ThemeName.ToLower <> "expression_dark" Then
                    .ModalBackground = m_MELRADEXBackgroundBrush
                End If
                .Owner = Owner
                'set default window Width if none passed
                If Width = 400 Then Width = 500
                txtBlk.MaxWidth = Width - 110
                If Width > 400 Then
                    Dim s2 As New Style(GetType(Telerik.Windows.Controls.RadAlert))
                    s2.Setters.Add(New Setter(FrameworkElement.MaxWidthProperty, CDbl(Width)))
                    .ContentStyle = s2
                End If
            End With
            RadWindow.Alert(AlertParams)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the user confirms. On failure it falls back to a Yes/No MsgBox, and
    ''' returns False if that fails as well.
    ''' </summary>
    Public Function DisplayConfirm(
       Message As String,
Optional Owner As ContentControl = Nothing,
Optional IconContent As Object = Nothing,
Optional DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner,
Optional Header As String = Nothing,
Optional Width As Integer = 400,
Optional UseYesNo As Boolean = True
   ) As Boolean
        'Displays a message in a RadConfirm
        Try
            Owner = FindOwnerWindow(Owner)
            If Owner Is Nothing OrElse Not Owner.Dispatcher.CheckAccess() Then
                'If invoked from another thread, invoke on this thread (prevents exception "The calling thread cannot access this object because a different thread owns it")
                Return System.Windows.Application.Current.Dispatcher.Invoke(Function() _
                  DisplayConfirmInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, UseYesNo))
            Else
                Return DisplayConfirmInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, UseYesNo)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Try
                cMELRADEX.cMELRADEXLog.InsertMsg("DisplayConfirm via MsgBox: " & Message, True, True)
                Return MsgBox(Message, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes
            Catch exMb As Exception
                Return False
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Written by OnPromptClosed and read by both DisplayConfirmInternal and DisplayPromptInternal;
    ''' it is per instance and is not cleared between dialogs.
    ''' </summary>
    Private Dim m_DialogResult As Boolean?
    ''' <summary>
    ''' Built like DisplayAlertInternal, except that an empty Header is passed on unchanged and
    ''' Yes/No captions can replace the button texts. The result comes from m_DialogResult as
    ''' OnPromptClosed left it, and is False when it holds no value or an error occurs.
    ''' </summary>
    Private Function DisplayConfirmInternal(
       Message As String,
Optional Owner As ContentControl = Nothing,
Optional IconContent As Object = Nothing,
Optional DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner,
Optional Header As String = Nothing,
Optional Width As Integer = 400,
Optional UseYesNo As Boolean = True
   ) As Boolean
        'Displays a message in a RadConfirm
        Dim Ndx As Integer
        Dim Prompt As DialogParameters
        DisplayConfirmInternal = False
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DisplayConfirm", MELRADEXCommon.TraceLevel.TraceLevelMethodArgs)
            cMELRADEX.cMELRADEXLog.InsertMsg("DisplayConfirm: " & Message, True, True)
            Owner = FindOwnerWindow(Owner)
            Dim txtBlk As New TextBlock
            Dim scrView As New ScrollViewer
            With scrView
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                If Owner IsNot Nothing Then
                    .MaxHeight = WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 100
                Else
                    .MaxHeight = WPFScreen.Primary.WorkingArea.Height - 300
                End If
                txtBlk.Margin = New Thickness(10)
                txtBlk.TextWrapping = TextWrapping.Wrap
                txtBlk.Text = Message
                txtBlk.MaxWidth = 230
                .Content = txtBlk
            End With
            Prompt = New DialogParameters
            With Prompt
                .Content = scrView
                .DialogStartupLocation = DialogStartupLocation
                .Header = Header
                .IconContent = IconContent 'use default icon
                If ThemeName.ToLower <> "expression_dark" Then
                    .ModalBackground = m_MELRADEXBackgroundBrush
                End If
                .Owner = Owner
                ' The handler stores the result in m_DialogResult, which is read right after
                ' Confirm returns.
                .Closed = AddressOf OnPromptClosed
                If UseYesNo Then
                    .CancelButtonContent = MELRADEX_Msg(4854) 'No
                    .OkButtonContent = MELRADEX_Msg(4851) 'Yes
                End If

                'set default window Width if none passed
                If Width = 400 Then Width = 500
                txtBlk.MaxWidth = Width - 110
                If Width > 400 Then
                    Dim s2 As New Style(GetType(Telerik.Windows.Controls.RadConfirm))
                    s2.Setters.Add(New Setter(FrameworkElement.MaxWidthProperty, CDbl(Width)))
                    .ContentStyle = s2
                End If
            End With
            RadWindow.Confirm(Prompt)
            If m_DialogResult.HasValue Then DisplayConfirmInternal = m_DialogResult.Value
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Function

    ''' <summary>
    ''' Returns the reply text. On failure it falls back to InputBox, and returns an empty string if
    ''' that fails too.
    ''' </summary>
    Public Function DisplayPrompt(
       Message As String,
Optional Owner As ContentControl = Nothing,
Optional IconContent As Object = Nothing,
Optional DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner,
Optional Header As String = Nothing,
Optional Width As Integer = 400,
Optional DefaultValue As String = ""
   ) As String
        'Displays a message in a RadPrompt
        Try
            Owner = FindOwnerWindow(Owner)
            If Owner Is Nothing OrElse Not Owner.Dispatcher.CheckAccess() Then
                'If invoked from another thread, invoke on this thread (prevents exception "The calling thread cannot access this object because a different thread owns it")
                Return System.Windows.Application.Current.Dispatcher.Invoke(Function() _
                  DisplayPromptInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, DefaultValue))
            Else
                Return DisplayPromptInternal(Message, Owner, IconContent, DialogStartupLocation, Header, Width, DefaultValue)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Try
                DisplayPrompt = InputBox(Message)
                cMELRADEX.cMELRADEXLog.InsertMsg("DisplayPrompt via InputBox: " & Message & vbNewLine & "Reply: " & DisplayPrompt, True, True)
            Catch exMb As Exception
                Return ""
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Holds PromptResult from the last closed dialog, written by OnPromptClosed.
    ''' </summary>
    Private Dim m_DialogReply As String

    ''' <summary>
    ''' Width works differently here: above 350 it sets both Width and MaxWidth of the RadPrompt.
    ''' The default 400 becomes 500, with text at 390; an explicit 300 gets no style and keeps the
    ''' text at 230. The message and reply are logged in the Finally, even on failure.
    ''' </summary>
    Public Function DisplayPromptInternal(
       Message As String,
Optional Owner As ContentControl = Nothing,
Optional IconContent As Object = Nothing,
Optional DialogStartupLocation As WindowStartupLocation = WindowStartupLocation.CenterOwner,
Optional Header As String = Nothing,
Optional Width As Integer = 400,
Optional DefaultValue As String = ""
   ) As String
        Dim Ndx As Integer
        Dim Prompt As DialogParameters
        Dim Reply As String = ""
        'Displays a message in a RadPrompt
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DisplayPrompt", MELRADEXCommon.TraceLevel.TraceLevelMethodArgs)
            If Len(Header) = 0 Then Header = cMELRADEX.ProductName
            Owner = FindOwnerWindow(Owner)
            Dim txtBlk As New TextBlock
            Dim scrView As New ScrollViewer
            With scrView
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                If Owner IsNot Nothing Then
                    .MaxHeight = WPFScreen.GetScreenFromElement(Owner).WorkingArea.Height - 100
                Else
                    .MaxHeight = WPFScreen.Primary.WorkingArea.Height - 300
                End If
                txtBlk.Margin = New Thickness(10)
                txtBlk.TextWrapping = TextWrapping.Wrap
                txtBlk.Text = Message
                txtBlk.MaxWidth = 230
                .Content = txtBlk
            End With
            Prompt = New DialogParameters
            With Prompt
                .Content = scrView
                .DefaultPromptResultValue = DefaultValue
                .DialogStartupLocation = DialogStartupLocation
                .Header = Header
                .IconContent = IconContent 'use default icon
                If ThemeName.ToLower <> "expression_dark" Then
                    .ModalBackground = m_MELRADEXBackgroundBrush
                End If
                .Owner = Owner
                .Closed = AddressOf OnPromptClosed

                'set default window Width if none passed
                If Width = 400 Then Width = 500
                If Width > 350 Then
                    txtBlk.MaxWidth = Width - 110
                    Dim s2 As New Style(GetType(RadPrompt))
                    s2.Setters.Add(New Setter(FrameworkElement.WidthProperty, CDbl(Width)))
                    s2.Setters.Add(New Setter(FrameworkElement.MaxWidthProperty, CDbl(Width)))
                    .ContentStyle = s2
                End If
                Telerik.Windows.Controls.RadWindow.Prompt(Prompt)
                ' The reply is taken whenever m_DialogResult holds any value, without checking
                ' that it is True. A Nothing reply becomes an empty string.
                If m_DialogResult.HasValue Then Reply = If(m_DialogReply, "")
            End With
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.cMELRADEXLog.InsertMsg("DisplayPrompt: " & Message & vbNewLine & "Reply: " & Reply, True, True)
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
        Return Reply
    End Function

    ''' <summary>
    ''' A missing DialogResult is stored as False, so after any closed dialog HasValue is true.
    ''' </summary>
    Private Sub OnPromptClosed(sender As Object, e As WindowClosedEventArgs)
        m_DialogResult = e.DialogResult
        If Not m_DialogResult.HasValue Then m_DialogResult = False
        m_DialogReply = e.PromptResult
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("OnPromptClosed: DialogResult={0}, DialogReply={1}",
              m_DialogResult, m_DialogReply), True, True)
    End Sub

    ''' <summary>
    ''' Wraps exception and will display an alert to user if UI is active
    ''' </summary>
    Public Sub DebugNotify(
      Exception As Exception,
Optional Owner As ContentControl = Nothing,
Optional Desc As String = "",
Optional Suffix As String = ""
   )
        ' Ex becomes either the caller's own exception or a new wrapper around it, and everything
        ' after the If works on Ex.
        Dim Ex As DorleTra.MELRADEXException
        ' An existing MELRADEXException is annotated in place, so the prefix and suffix also
        ' appear wherever the caller rethrows it. Any other exception is wrapped with warning
        ' severity.
        If TypeOf Exception Is DorleTra.MELRADEXException Then
            Ex = CType(Exception, DorleTra.MELRADEXException)
            If Len(Desc) > 0 Then Ex.AddMessagePrefix(Desc)
            If Len(Suffix) > 0 Then Ex.AddMessage(Suffix)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(Ex.ToString, True, True)
            End If
        Else
            Ex = New DorleTra.MELRADEXException(cMELRADEX, Exception, 0, Desc, MELRADEXCommon.EventSeverity.ErrorWarning,
            MELRADEXCommon.EventCategory.Bug, Suffix)
            If Len(Desc) = 0 Then
                ' The generic prefix is added only to wrapped exceptions given no description; a
                ' given Desc already forms the wrapper's message.
                Ex.AddMessagePrefix("An unexpected error has occurred. " & vbNewLine)
            End If
        End If
        'Log Event
        Dim ev As EventLogEntryType = EventLogEntryType.Information
        ' Severity above ErrorWarning counts as critical, and equal to it counts as a warning.
        ' Anything below is logged as Information and not counted. Reaching either maximum only
        ' sets MELRADEX_TerminateProgram; nothing here ends the program.
        If Ex.EventSeverity > MELRADEXCommon.EventSeverity.ErrorWarning Then
            ev = EventLogEntryType.Error
            cMELRADEX.MELRADEX_ErrorCountCritical += 1
            If cMELRADEX.MELRADEX_ErrorCountCritical >= cMELRADEX.MELRADEX_ErrorCountMaxCritical Then cMELRADEX.MELRADEX_TerminateProgram = True
        ElseIf Ex.EventSeverity = MELRADEXCommon.EventSeverity.ErrorWarning Then
            ev = EventLogEntryType.Warning
            cMELRADEX.MELRADEX_ErrorCountWarnings += 1
            If cMELRADEX.MELRADEX_ErrorCountWarnings >= cMELRADEX.MELRADEX_ErrorCountMaxWarnings Then cMELRADEX.MELRADEX_TerminateProgram = True
        End If
        ' The event log gets the full ToString, while the alert below shows only Message.
        cMELRADEX.MELRADEX_LogEvent(Ex.ToString, ev, 0)
        'Display to user
        If Not cMELRADEX.NoUserInterface Then
            ' Width 600 is above 400, so the alert gets a MaxWidth style of 600 and its text a
            ' maximum width of 490.
            DisplayAlert(Ex.Message, Owner, Nothing, WindowStartupLocation.CenterOwner,
                 "Application Error: " & cMELRADEX.MELRADEX_ProgramName & " " & cMELRADEX.ProductVersion, 600)
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
            ' After the alert, buffered log lines from all threads are flushed, and the wrap trace
            ' is dumped when the log is not open.
            If Not cMELRADEX.cMELRADEXLog.LogIsOpen Then cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
        End If
    End Sub

    ''' <summary>
    ''' The tab background is hidden for every theme. Only an exact windows7 or windows8 name forces
    ''' Office_Blue onto this control, so windows8touch keeps the application theme.
    ''' </summary>
    Public Sub SetRadTabTheme(RadTabControl As Telerik.Windows.Controls.RadTabControl)
        Dim Ndx As Integer
        Try
            Ndx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetRadTabTheme", MELRADEXCommon.TraceLevel.TraceLevelProcedure)
            RadTabControl.BackgroundVisibility = Visibility.Hidden
            Select Case ThemeName.ToLower
                Case "windows8", "windows7"
                    StyleManager.SetTheme(RadTabControl, New Office_BlueTheme())
            End Select
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Ndx)
        End Try
    End Sub


    ''' <summary>
    ''' A given control resolves to itself when it is a Window, or otherwise to the window
    ''' containing it, and is used only if that window is visible. Otherwise the lookup falls back
    ''' to the application's windows. With exactly one window that is visible, MainWindow is
    ''' returned.
    ''' </summary>
    Public Function FindOwnerWindow(ContentControl As ContentControl) As Window
        FindOwnerWindow = Nothing
        If ContentControl IsNot Nothing Then
            If TypeOf (ContentControl) Is Window Then
                FindOwnerWindow = CType(ContentControl, Window)
            Else
                FindOwnerWindow = Window.GetWindow(ContentControl)
            End If
            If FindOwnerWindow IsNot Nothing AndAlso FindOwnerWindow.IsVisible Then
                Exit Function
            End If
            FindOwnerWindow = Nothing
        End If
        'If owner is not specified, use currently active window
        Try
            If Application.Current Is Nothing OrElse Application.Current.Windows.Count = 0 Then
                Exit Function
            ElseIf Application.Current.Windows.Count = 1 AndAlso Application.Current.Windows(0).IsVisible Then
                FindOwnerWindow = Application.Current.MainWindow
                Exit Function
            End If
            'Locate active window with highest ZOrder
            For Each wdw As Window In Application.Current.Windows
                If wdw.IsVisible Then
                    If FindOwnerWindow Is Nothing OrElse wdw.IsActive Then
                        FindOwnerWindow = wdw
                    End If
                End If
            Next
        Catch ex As Exception
            'ignore
        End Try
    End Function

End Class
