' Stand-in for the game's renderer as the script hook reaches it: native calls that draw text,
' and scaleform movies. Each frame's picture is collected in Renderer.Frame for GameHost to print.
Imports System.Globalization

''' <summary>
''' What this frame shows, one line a text or movie, and the movies requested so far by handle.
''' </summary>
Public Module Renderer
    Public ReadOnly Frame As New List(Of String)
    Public ReadOnly Movies As New Dictionary(Of Integer, String)
End Module

''' <summary>
''' A movie. Render2D shows it on this frame; CallFunction is printed.
''' </summary>
Public Class Scaleform

    Private ReadOnly _handle As Integer

    Public Sub New(ByVal handle As Integer)
        _handle = handle
    End Sub

    Public Sub Render2D()
        Frame.Add("movie " & Movies(_handle))
    End Sub

    Public Sub CallFunction(ByVal name As String, ByVal ParamArray args As Object())
        Console.WriteLine(("scaleform: " & name & " " & String.Join(" ", args)).Trim.Replace(vbLf, "\n"))
    End Sub

End Class

Namespace Native

    Public Enum Hash
        REQUEST_SCALEFORM_MOVIE
        SET_TEXT_FONT
        SET_TEXT_SCALE
        SET_TEXT_COLOUR
        SET_TEXT_DROP_SHADOW
        SET_TEXT_OUTLINE
        SET_TEXT_CENTRE
        SET_TEXT_RIGHT_JUSTIFY
        _SET_TEXT_ENTRY
        _ADD_TEXT_COMPONENT_STRING
        _DRAW_TEXT
    End Enum

    Public NotInheritable Class [Function]

        ' The style of the next text. _DRAW_TEXT uses it, then sets it back, as the game does.
        Private Shared _scale As Single = 1.0F
        Private Shared _colour As String = "#FFFFFF"
        Private Shared _align As String = ""
        Private Shared _text As String = ""

        ''' <summary>
        ''' The one call with a result here: REQUEST_SCALEFORM_MOVIE, which gives the handle of a
        ''' new movie with the name in args(0).
        ''' </summary>
        Public Shared Function [Call](Of T)(ByVal code As Hash, ByVal ParamArray args As Object()) As T
            Movies.Add(Movies.Count + 1, CStr(args(0)))
            Return CType(CObj(Movies.Count), T)
        End Function

        ''' <summary>
        ''' Font, drop shadow and outline are taken but not shown in the printed picture.
        ''' </summary>
        Public Shared Sub [Call](ByVal code As Hash, ByVal ParamArray args As Object())
            Select Case code
                Case Hash.SET_TEXT_SCALE
                    _scale = CSng(args(1))
                Case Hash.SET_TEXT_COLOUR
                    _colour = String.Format("#{0:X2}{1:X2}{2:X2}", CInt(args(0)), CInt(args(1)), CInt(args(2)))
                Case Hash.SET_TEXT_CENTRE
                    _align = " centre"
                Case Hash.SET_TEXT_RIGHT_JUSTIFY
                    _align = " right"
                Case Hash._SET_TEXT_ENTRY
                    _text = ""
                Case Hash._ADD_TEXT_COMPONENT_STRING
                    _text &= CStr(args(0))
                Case Hash._DRAW_TEXT
                    Frame.Add(String.Format(CultureInfo.InvariantCulture, """{0}"" {1} {2} {3} {4}{5}", _text, CSng(args(0)), CSng(args(1)), _scale, _colour, _align))
                    _scale = 1.0F
                    _colour = "#FFFFFF"
                    _align = ""
            End Select
        End Sub

    End Class

End Namespace
