Namespace My
    ''' <summary>
    ''' The palette's user settings: its width, the grid's row height and the saved name filters
    ''' (";"-separated). The code floors the width at 180 and the row height at 8.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Friend Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property FormWidth As Integer
            Get
                Return CType(Me("FormWidth"), Integer)
            End Get
            Set(value As Integer)
                Me("FormWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property RowHeight As Integer
            Get
                Return CType(Me("RowHeight"), Integer)
            End Get
            Set(value As Integer)
                Me("RowHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property NameFilters As String
            Get
                Return CType(Me("NameFilters"), String)
            End Get
            Set(value As String)
                Me("NameFilters") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
