Imports GTA
Imports GTA.Native

''' <summary>
''' Text styles for KillingSpree.DrawText, and the call that hands it the text to draw.
''' </summary>
Public Module Resources

    ''' <summary>
    ''' The game's font numbers.
    ''' </summary>
    Public Enum GTAFont
        Pricedown = 7
    End Enum

    <Flags>
    Public Enum GTAFontAlign
        Left = 1
        Center = 2
        Right = 4
    End Enum

    <Flags>
    Public Enum GTAFontStyleOptions
        Outline = 1
        DropShadow = 2
    End Enum

    ''' <summary>
    ''' Adds the text to the text command that _SET_TEXT_ENTRY began. One text component holds at
    ''' most 99 characters, so a longer text goes in several.
    ''' </summary>
    Public Sub PushBigString(ByVal text As String)
        For start As Integer = 0 To text.Length - 1 Step 99
            Native.Function.Call(Hash._ADD_TEXT_COMPONENT_STRING, text.Substring(start, Math.Min(99, text.Length - start)))
        Next
    End Sub

End Module
