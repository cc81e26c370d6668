' The product's own strings are kept hidden; this table stands for them. Each member returns a
' neutral placeholder that names it, save three whose form the calling code fixes: GetString39 is
' the empty answer of the filter prompt and the empty filter entry, so it is empty; GetString101
' joins the saved filters that the code splits on ";" and trims by one character, so it is ";";
' GetString50 is parsed by New Guid, so it is a GUID made for this project.
Namespace Global.App.Resources
    Friend NotInheritable Class StringTable
        Friend Shared Function GetString7() As String
            Return NameOf(GetString7)
        End Function
        Friend Shared Function GetString20() As String
            Return NameOf(GetString20)
        End Function
        Friend Shared Function GetString21() As String
            Return NameOf(GetString21)
        End Function
        Friend Shared Function GetString22() As String
            Return NameOf(GetString22)
        End Function
        Friend Shared Function GetString23() As String
            Return NameOf(GetString23)
        End Function
        Friend Shared Function GetString24() As String
            Return NameOf(GetString24)
        End Function
        Friend Shared Function GetString25() As String
            Return NameOf(GetString25)
        End Function
        Friend Shared Function GetString26() As String
            Return NameOf(GetString26)
        End Function
        Friend Shared Function GetString27() As String
            Return NameOf(GetString27)
        End Function
        ''' <summary>
        ''' Start passes this both to Activate, in every mode, and as the second argument of
        ''' NewLicense outside development mode, so both calls always receive the same text.
        ''' </summary>
        Friend Shared Function GetString28() As String
            Return NameOf(GetString28)
        End Function
        ''' <summary>
        ''' Read only outside development mode, where it becomes the license options' iCode.
        ''' </summary>
        Friend Shared Function GetString29() As String
            Return NameOf(GetString29)
        End Function
        ''' <summary>
        ''' Read only outside development mode, where it becomes the license options' SpecialKey.
        ''' </summary>
        Friend Shared Function GetString30() As String
            Return NameOf(GetString30)
        End Function
        Friend Shared Function GetString35() As String
            Return NameOf(GetString35)
        End Function
        Friend Shared Function GetString39() As String
            Return ""
        End Function
        ''' <summary>
        ''' LocalizedStrings.GetStringA uses this not as shown text but as the resource name it
        ''' looks up; ResourceManager.GetString returns Nothing when no resource bears that name.
        ''' </summary>
        Friend Shared Function GetString40() As String
            Return NameOf(GetString40)
        End Function
        ''' <summary>
        ''' The resource name looked up by GetStringB, in the same way that GetString40 serves
        ''' GetStringA.
        ''' </summary>
        Friend Shared Function GetString41() As String
            Return NameOf(GetString41)
        End Function
        ''' <summary>
        ''' The resource name looked up by GetStringC.
        ''' </summary>
        Friend Shared Function GetString42() As String
            Return NameOf(GetString42)
        End Function
        ''' <summary>
        ''' The resource name looked up by GetStringD.
        ''' </summary>
        Friend Shared Function GetString43() As String
            Return NameOf(GetString43)
        End Function
        ''' <summary>
        ''' Message box text for LAYOUTPALETTE when ValidCadVersion(25) fails, shown before the
        ''' palette or the license is touched.
        ''' </summary>
        Friend Shared Function GetString46() As String
            Return NameOf(GetString46)
        End Function
        ''' <summary>
        ''' This one text is that message box's caption, the PaletteSet's first constructor argument
        ''' and the palette's Text, so changing it changes all three.
        ''' </summary>
        Friend Shared Function GetString47() As String
            Return NameOf(GetString47)
        End Function
        ''' <summary>
        ''' Written to the command line on each LAYOUTPALETTE run, but only in development mode.
        ''' </summary>
        Friend Shared Function GetString48() As String
            Return NameOf(GetString48)
        End Function
        ''' <summary>
        ''' Second PaletteSet constructor argument, read only when the palette is first built.
        ''' </summary>
        Friend Shared Function GetString49() As String
            Return NameOf(GetString49)
        End Function
        ''' <summary>
        ''' Parsed only when the palette is first built; New Guid throws FormatException for text
        ''' that is not in GUID form, and the command would stop there.
        ''' </summary>
        Friend Shared Function GetString50() As String
            Return "23f6fd46-b1ef-4fd7-bce7-6d07787b1eb1"
        End Function
        ''' <summary>
        ''' Name passed with LayoutControl to Palette.Add, read once when the palette is first
        ''' built.
        ''' </summary>
        Friend Shared Function GetString51() As String
            Return NameOf(GetString51)
        End Function
        Friend Shared Function GetString52() As String
            Return NameOf(GetString52)
        End Function
        Friend Shared Function GetString60() As String
            Return NameOf(GetString60)
        End Function
        Friend Shared Function GetString64() As String
            Return NameOf(GetString64)
        End Function
        Friend Shared Function GetString66() As String
            Return NameOf(GetString66)
        End Function
        Friend Shared Function GetString69() As String
            Return NameOf(GetString69)
        End Function
        Friend Shared Function GetString70() As String
            Return NameOf(GetString70)
        End Function
        Friend Shared Function GetString73() As String
            Return NameOf(GetString73)
        End Function
        Friend Shared Function GetString79() As String
            Return NameOf(GetString79)
        End Function
        Friend Shared Function GetString81() As String
            Return NameOf(GetString81)
        End Function
        Friend Shared Function GetString84() As String
            Return NameOf(GetString84)
        End Function
        Friend Shared Function GetString85() As String
            Return NameOf(GetString85)
        End Function
        Friend Shared Function GetString86() As String
            Return NameOf(GetString86)
        End Function
        Friend Shared Function GetString87() As String
            Return NameOf(GetString87)
        End Function
        Friend Shared Function GetString88() As String
            Return NameOf(GetString88)
        End Function
        Friend Shared Function GetString89() As String
            Return NameOf(GetString89)
        End Function
        Friend Shared Function GetString90() As String
            Return NameOf(GetString90)
        End Function
        Friend Shared Function GetString91() As String
            Return NameOf(GetString91)
        End Function
        Friend Shared Function GetString92() As String
            Return NameOf(GetString92)
        End Function
        Friend Shared Function GetString93() As String
            Return NameOf(GetString93)
        End Function
        Friend Shared Function GetString94() As String
            Return NameOf(GetString94)
        End Function
        Friend Shared Function GetString95() As String
            Return NameOf(GetString95)
        End Function
        Friend Shared Function GetString96() As String
            Return NameOf(GetString96)
        End Function
        Friend Shared Function GetString97() As String
            Return NameOf(GetString97)
        End Function
        Friend Shared Function GetString101() As String
            Return ";"
        End Function
    End Class
End Namespace
