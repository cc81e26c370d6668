' Registers Bootstrap as the AutoCAD extension, so Start runs when the assembly loads. Start
' activates with a StringTable string, builds a license object unless Commands.DevelopmentMode is
' set, and greets the user when a document is open. LayoutHelpers supplies the layout lookups,
' name-string helpers and highlight style that ucLayouts uses. LocalizedStrings lazily builds a
' resource manager for four keyed lookups. Commands holds the shared state (mode flag, license,
' palette, control) and the LAYOUTPALETTE command. That command checks the host version and the
' license, builds the palette set once and toggles its visibility afterwards.
Imports System.Windows.Forms
Imports PELREDEX_AutoCAD.Commons1
Imports Autodesk.AutoCAD.DatabaseServices
Imports App.Resources

<Assembly: Autodesk.AutoCAD.Runtime.ExtensionApplication(GetType(Bootstrap))>

Friend Class Bootstrap
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    ''' <summary>
    ''' Initialize entry point. In development mode LicenseInfo stays Nothing, and cmdLayoutPalette
    ''' and ucLayouts_Load test DevelopmentMode before they call it.
    ''' </summary>
    Public Sub Start() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        Activate(StringTable.GetString28())
        Dim options As New FENROTOR_World.LicenseOptions
        If Not Commands.DevelopmentMode Then
            options.AppPath = My.Application.Info.DirectoryPath
            options.iCode = StringTable.GetString29()
            options.ProductName = GetAssemblyInfo().ProductName
            options.ProductVersion = GetAssemblyInfo().Version
            options.AcadAppCOM = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
            options.SpecialKey = StringTable.GetString30()
            options.TrialLimit = 30
            options.TrialMode = FENROTOR_World.License.TrialMode.SharedIni
            Commands.LicenseInfo = FENROTOR_World.License.NewLicense(options, StringTable.GetString28())
        End If
        ' The greeting goes through ThisEditor, so it is written only when ThisDocument returns a
        ' document at load time.
        If Not ThisDocument() Is Nothing Then
            ShowWelcomeMessage()
        End If
    End Sub

    Friend Sub Shutdown() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
    End Sub

    Friend Shared Sub ShowWelcomeMessage()
        ThisEditor().WriteMessage(vbLf & GetAssemblyInfo().ProductName & " version " & GetAssemblyInfo().Version.ToString & " by " & GetAssemblyInfo().CompanyName & " loaded." & vbLf)
    End Sub

    Friend Shared Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        ' Reads the attributes of the assembly that contains this code, not the host's, so the
        ' product name, version and company are the plugin's own.
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function
End Class

Friend Module LayoutHelpers

    Public Const PaletteName As String = "Layout Palette"

    ''' <summary>
    ''' Cloned from the grid's default style in ucLayouts_Load and given a new font whenever the row
    ''' height changes; HighlightRow applies it.
    ''' </summary>
    Public HighlightStyle As DataGridViewCellStyle

    ''' <summary>
    ''' Outside development mode this returns False at once and opens nothing. Otherwise it opens
    ''' the layout's block table record and scans its entities for tables. The first table whose
    ''' top-left cell text, upper-cased, contains LAYOUT NAME makes the result True. The Model
    ''' layout gives False.
    ''' </summary>
    Public Function HasTitleBlock(ByVal theLayout As Autodesk.AutoCAD.DatabaseServices.Layout) As Boolean
        If Not Commands.DevelopmentMode Then
            Return False
        End If
        Dim blnReturnValue As Boolean
        Using myTrans As Transaction = NewTrans(Nothing)
            If theLayout.LayoutName = "Model" Then
                Return False
            End If
            Dim id As ObjectId
            Dim ThisTable As Table
            Dim blk As BlockTableRecord = myTrans.GetObject(theLayout.BlockTableRecordId, OpenMode.ForRead)
            Using bent As BlockTableRecordEnumerator = blk.GetEnumerator
                While bent.MoveNext
                    id = bent.Current
                    If id.ObjectClass.DxfName = "ACAD_TABLE" Then
                        ThisTable = myTrans.GetObject(id, OpenMode.ForRead)
                        ' A cell whose Value is Nothing throws on ToString; the catch skips that
                        ' table and the scan goes on with the next entity.
                        Try
                            ' Example: a cell reading "Layout name: A1" becomes "LAYOUT NAME: A1"
                            ' and matches the *LAYOUT NAME* pattern.
                            If ThisTable.Cells.Item(0, 0).Value.ToString.ToUpper Like "*LAYOUT NAME*" Then
                                blnReturnValue = True
                                Exit While
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End While
            End Using
        End Using
        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Acts only in development mode: True gives the first cell the shared HighlightStyle, and
    ''' False returns it to the grid's default style.
    ''' </summary>
    Public Sub HighlightRow(ByVal row As DataGridViewRow, ByVal SetUnderline As Boolean)
        If Not Commands.DevelopmentMode Then
            Exit Sub
        End If
        If SetUnderline Then
            row.Cells(0).Style = HighlightStyle
        Else
            row.Cells(0).Style = row.DataGridView.DefaultCellStyle
        End If
    End Sub

    Public Function ContainsPipe(ByVal str As String) As Boolean
        If str Like "*|*" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the text before the first pipe, e.g. "XREF|Name" gives "XREF" and "|Name" gives an
    ''' empty string; text with no pipe also yields an empty string.
    ''' </summary>
    Public Function ExtractName(ByVal str As String) As String
        Dim strReturnValue As String
        If str Like "*|*" Then
            strReturnValue = str.Split("|"c)(0)
        Else
            strReturnValue = ""
        End If
        Return strReturnValue
    End Function

    Public Function RemovePrefix(ByVal Str As String, ByVal amount As Integer) As String
        ' Drops the first amount characters; String.Remove throws ArgumentOutOfRangeException when
        ' amount exceeds the length. The filter code calls it with 1 to drop the separator placed
        ' before the first entry.
        Return Str.Remove(0, amount)
    End Function

    Public Function RemoveSuffix(ByVal Str As String, ByVal amount As Integer) As String
        ' Keeps the first Length minus amount characters, e.g. ("Layout12", 2) gives "Layout".
        Return Str.Remove(Str.Length - amount)
    End Function

    ''' <summary>
    ''' Matches by name. It reads the current layout name from LayoutManager, opens each entry of
    ''' the layout dictionary and returns the id of the layout with that name. If none matches, the
    ''' default ObjectId comes back.
    ''' </summary>
    Public Function GetCurrentLayoutId() As ObjectId
        Dim Dict As DBDictionary
        Dim myTrans As Transaction
        Dim DictEnt As DBDictionaryEntry
        Dim LayoutName As String = LayoutManager.Current.CurrentLayout
        myTrans = NewTrans(Nothing)
        Using myTrans
            Dict = myTrans.GetObject(ThisDatabase().LayoutDictionaryId, OpenMode.ForRead)
            Using de As DbDictionaryEnumerator = Dict.GetEnumerator
                While de.MoveNext
                    DictEnt = de.Current
                    If CType(myTrans.GetObject(DictEnt.Value, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Layout).LayoutName = LayoutName Then
                        Return DictEnt.Value
                    End If
                End While
            End Using
        End Using
        Return Nothing
    End Function
End Module

''' <summary>
''' Resource accessor whose manager reads the md_Commands resource set from this assembly.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
 System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class LocalizedStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("md_Commands", GetType(LocalizedStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    ''' <summary>
    ''' Each GetString function looks up a resource whose key comes from StringTable;
    ''' ResourceManager.GetString returns Nothing when the key is absent.
    ''' </summary>
    Friend Shared Function GetStringA() As String
        Return ResourceManager.GetString(StringTable.GetString40(), resourceCulture)
    End Function

    Friend Shared Function GetStringB() As String
        Return ResourceManager.GetString(StringTable.GetString41(), resourceCulture)
    End Function

    Friend Shared Function GetStringC() As String
        Return ResourceManager.GetString(StringTable.GetString42(), resourceCulture)
    End Function

    Friend Shared Function GetStringD() As String
        Return ResourceManager.GetString(StringTable.GetString43(), resourceCulture)
    End Function
End Class

Public Class Commands
    ''' <summary>
    ''' False turns on the license checks. True skips them and enables the title-block highlighting,
    ''' the extra filter item and the fixed grid styling in ucLayouts.
    ''' </summary>
    Friend Shared DevelopmentMode As Boolean = False
    Friend Shared LicenseInfo As FENROTOR_World.License
    Friend Shared LicensedStatus As String = "Licensed"

    ''' <summary>
    ''' Created once by cmdLayoutPalette and kept for the session; ucLayouts copies this field into
    ''' its own mParent when it is constructed.
    ''' </summary>
    Friend Shared Palette As Autodesk.AutoCAD.Windows.PaletteSet
    Friend Shared LayoutControl As ucLayouts

    ''' <summary>
    ''' Reads ACADVER, parses its first four characters as a Double and accepts versions up to
    ''' maxversion. Example: a value starting "24.1" parses to 24.1, which passes for 25. A missing
    ''' variable or a prefix that does not parse gives False.
    ''' </summary>
    Public Shared Function ValidCadVersion(ByVal maxversion As Double) As Boolean
        Dim CadVersion As Object
        Const cnstCadVersion As String = "ACADVER"
        Dim valid As Boolean = False
        CadVersion = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable(cnstCadVersion)
        If Not CadVersion Is Nothing Then
            Dim Version As Double
            If Double.TryParse(CadVersion.ToString.Substring(0, 4), Version) Then
                If Version <= maxversion Then
                    valid = True
                End If
            End If
        End If
        Return valid
    End Function

    <Autodesk.AutoCAD.Runtime.CommandMethod("JTBWPLUGINS", "LAYOUTPALETTE", Autodesk.AutoCAD.Runtime.CommandFlags.Session)> _
    Public Shared Sub cmdLayoutPalette()
        If Not ValidCadVersion(25) Then
            MessageBox.Show(StringTable.GetString46(), StringTable.GetString47(), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If DevelopmentMode Then
            ThisEditor().WriteMessage(StringTable.GetString48())
        End If
        ' A visible palette is simply hidden, with no license check, so the command acts as a
        ' toggle.
        If Not Palette Is Nothing Then
            If Palette.Visible Then
                Palette.Visible = Not Palette.Visible
                Exit Sub
            End If
        End If

        ' Only the show path needs a license or running trial; a status other than LicensedStatus
        ' ends the command.
        If Not DevelopmentMode Then
            If LicenseInfo.CheckLicenseOrTrial(False, 0, False) <> LicensedStatus Then
                Exit Sub
            End If
        End If
        ' Width is the saved FormWidth, which the grid's Resize handler stores, but at least 180;
        ' height starts at 300.
        Dim sizePS As New Drawing.Size(Math.Max(180, My.Settings.FormWidth), 300)
        If Palette Is Nothing Then
            Palette = New Autodesk.AutoCAD.Windows.PaletteSet(StringTable.GetString47(), StringTable.GetString49(), New Guid(StringTable.GetString50()))
            Palette.Text = StringTable.GetString47()
            Palette.Size = sizePS
            ' The control's field initializer reads Commands.Palette into mParent, so Palette must
            ' be assigned before this line.
            LayoutControl = New ucLayouts
            Dim MySize As System.Drawing.Size
            MySize = LayoutControl.MinimumSize
            MySize.Width += 20
            Palette.MinimumSize = MySize
            Palette.Add(StringTable.GetString51(), LayoutControl)
        Else
            Palette.Size = sizePS
        End If
        ' Resets the control's freeze counter, which starts at 1, so the control responds to
        ' selection and notifier events.
        LayoutControl.ClearVariables()
        If Not DevelopmentMode Then
            ' The activation button is shown only while the license check does not report
            ' LicensedStatus.
            LayoutControl.GetActivateButton().Visible = (LicenseInfo.Licensed(False, False, True) <> LicensedStatus)
        End If
        ' An existing palette that reaches this line is hidden, because a visible one returned
        ' above, so the toggle shows it.
        Palette.Visible = Not Palette.Visible
    End Sub

End Class
