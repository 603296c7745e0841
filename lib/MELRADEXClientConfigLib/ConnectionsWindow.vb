Imports System.Windows
Imports System.Windows.Controls
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports PelneVex

''' <summary>
''' The dialog in which the user picks the schedulers the endpoint takes its jobs from: one box per
''' computer of the configuration (ticked when it is a scheduler) and a name to add. OK marks the
''' ticked computers as schedulers (the scheduler bit of their configuration's Flags), makes an
''' agent item for each and writes the configuration.
''' </summary>
Friend Class ConnectionsWindow
    Inherits Window

    ''' <summary>
    ''' Supplies both the configuration whose computers fill the list and the service set that gets
    ''' an agent item for each ticked computer.
    ''' </summary>
    Private ReadOnly m_ServiceSet As ComServiceSet
    ''' <summary>
    ''' Holds only CheckBox children, each with a computer name as its Content. AddComputer and
    ''' SaveSchedulers cast every child to CheckBox, so adding any other control here makes their
    ''' loops throw.
    ''' </summary>
    Private ReadOnly m_List As New StackPanel
    Private ReadOnly m_NewName As New TextBox With {.Width = 200}

    Public Sub New(ServiceSet As ComServiceSet)
        m_ServiceSet = ServiceSet
        Title = "Schedulers"
        SizeToContent = SizeToContent.WidthAndHeight
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ResizeMode = ResizeMode.NoResize

        ' Duplicate computer names, compared without case, merge into one box, and the last
        ' entry's scheduler state wins.
        For Each Config As ServiceConfig In ServiceSet.clsMELRADEXComConfig.ServiceConfigList
            AddComputer(Config.ComputerName, Config.HasScheduler)
        Next

        Dim AddButton As New Button With {.Content = "Add", .Margin = New Thickness(4, 0, 0, 0), .Padding = New Thickness(8, 2, 8, 2)}
        ' Trims the typed name and skips it if it is blank. A name already listed only gets its
        ' box ticked. The text box is cleared in every case.
        AddHandler AddButton.Click, Sub()
                                        If Len(Trim(m_NewName.Text)) > 0 Then AddComputer(Trim(m_NewName.Text), True)
                                        m_NewName.Text = ""
                                    End Sub
        Dim OkButton As New Button With {.Content = "OK", .IsDefault = True, .Width = 80, .Margin = New Thickness(0, 0, 4, 0)}
        ' Saves first, because setting DialogResult closes the dialog. If SaveSchedulers throws,
        ' DialogResult is never set and the window stays open.
        AddHandler OkButton.Click, Sub()
                                       SaveSchedulers()
                                       DialogResult = True
                                   End Sub
        ' IsCancel closes the dialog without calling SaveSchedulers, so Cancel leaves the
        ' configuration untouched.
        Dim CancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .Width = 80}

        Dim AddRow As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 8, 0, 8)}
        AddRow.Children.Add(m_NewName)
        AddRow.Children.Add(AddButton)
        Dim Buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Buttons.Children.Add(OkButton)
        Buttons.Children.Add(CancelButton)
        Dim Root As New StackPanel With {.Margin = New Thickness(8), .MinWidth = 300}
        Root.Children.Add(New TextBlock With {.Text = "Computers that run a scheduler:", .Margin = New Thickness(0, 0, 0, 4)})
        Root.Children.Add(New ScrollViewer With {.Content = m_List, .MaxHeight = 300, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Root.Children.Add(AddRow)
        Root.Children.Add(Buttons)
        Content = Root
    End Sub

    ''' <summary>
    ''' Matches names without regard to case, so adding "SRV1" when "Srv1" is listed re-ticks the
    ''' existing box instead of adding a second one.
    ''' </summary>
    Private Sub AddComputer(ComputerName As String, IsScheduler As Boolean)
        For Each Box As CheckBox In m_List.Children
            If String.Compare(CStr(Box.Content), ComputerName, True) = 0 Then
                Box.IsChecked = IsScheduler
                Return
            End If
        Next
        m_List.Children.Add(New CheckBox With {.Content = ComputerName, .IsChecked = IsScheduler, .Margin = New Thickness(0, 2, 0, 2)})
    End Sub

    ''' <summary>
    ''' Every listed box is written back, ticked or not. Computers that are new to the configuration
    ''' are created first, so an unticked new name still ends up in the configuration with the
    ''' scheduler bit cleared.
    ''' </summary>
    Private Sub SaveSchedulers()
        Dim Config As MELRADEXComConfig = m_ServiceSet.clsMELRADEXComConfig
        For Each Box As CheckBox In m_List.Children
            Dim ComputerName As String = CStr(Box.Content)
            Dim Service As ServiceConfig = Config.FindOrCreateServiceConfig(ComputerName, "", MFTEnums.AgentConfig_Flags.Defaulted)
            ' IsChecked is a nullable Boolean. Visual Basic treats Nothing as False here, so an
            ' indeterminate box counts as unticked.
            If Box.IsChecked Then
                ' Or sets only the scheduler bit, leaving every other bit of Flags as it was. The
                ' And Not below clears that bit the same way.
                Service.Flags = Service.Flags Or MFTEnums.Server_ServiceConfigsFlags.Flg_ScheduleSync
                m_ServiceSet.FindOrCreateServiceItem(ComputerName, "", MFTEnums.AgentConfig_Flags.Defaulted)
            Else
                Service.Flags = Service.Flags And Not MFTEnums.Server_ServiceConfigsFlags.Flg_ScheduleSync
            End If
        Next
        ' Writes the whole configuration once, after all boxes are processed, rather than once per
        ' computer.
        Config.WriteXMLDatabase()
    End Sub
End Class
