' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime and Windows, not AutoCAD: the attributes and the
' start interface by which the host finds a plug-in's commands and start, and the palette window.
Namespace Autodesk.AutoCAD.Runtime

    Public Enum CommandFlags
        Session
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        ''' <summary>
        ''' Here the group name and the flags are dropped and only the global name is kept, unlike
        ''' AutoCAD's attribute, which keeps the group name and the flags as well.
        ''' </summary>
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <AttributeUsage(AttributeTargets.Assembly)>
    Public Class ExtensionApplicationAttribute
        Inherits Attribute
        Public ReadOnly Property Type As Type

        Public Sub New(type As Type)
            Me.Type = type
        End Sub
    End Class

    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Windows

    Public Enum StateEventIndex
        Show
        Hide
    End Enum

    Public Class PaletteSetStateEventArgs
        Inherits EventArgs
        Public ReadOnly Property NewState As StateEventIndex

        Friend Sub New(newState As StateEventIndex)
            Me.NewState = newState
        End Sub
    End Class

    ''' <summary>A palette: a tool window showing what is added to it; closing it hides it.</summary>
    Public Class PaletteSet
        Private ReadOnly Window As New Form With {.FormBorderStyle = FormBorderStyle.SizableToolWindow, .ShowInTaskbar = False}
        Public Event StateChanged(sender As Object, e As PaletteSetStateEventArgs)
        Public Property KeepFocus As Boolean

        Public Sub New(name As String, command As String, toolId As Guid)
            Window.Text = name
            AddHandler Window.FormClosing, Sub(sender, e)
                                               If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
                                               e.Cancel = True
                                               Visible = False
                                           End Sub
        End Sub

        Public Property Text As String
            Get
                Return Window.Text
            End Get
            Set(value As String)
                Window.Text = value
            End Set
        End Property

        Public Property Size As Size
            Get
                Return Window.Size
            End Get
            Set(value As Size)
                Window.Size = value
            End Set
        End Property

        Public Property MinimumSize As Size
            Get
                Return Window.MinimumSize
            End Get
            Set(value As Size)
                Window.MinimumSize = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Window.Visible
            End Get
            Set(value As Boolean)
                Window.Visible = value
                RaiseEvent StateChanged(Me, New PaletteSetStateEventArgs(If(value, StateEventIndex.Show, StateEventIndex.Hide)))
            End Set
        End Property

        ''' <summary>
        ''' This stub ignores the name and lets the control fill the whole window, unlike AutoCAD's
        ''' palette set, which shows each added control as a tab titled with that name.
        ''' </summary>
        Public Sub Add(name As String, control As Control)
            control.Dock = DockStyle.Fill
            Window.Controls.Add(control)
        End Sub
    End Class
End Namespace
