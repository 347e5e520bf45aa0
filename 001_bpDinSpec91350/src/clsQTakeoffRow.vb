''' <summary>
''' Builds fixed-width quantity takeoff lines of 80 characters: the base class fills a Space(80)
''' buffer and writes Addr at index 69, and each subclass starts from its parent's string and
''' replaces fixed columns before that. A comment line puts "*" at index 12 and 55 characters of
''' text from 13; a formula line puts its two-character code at 29, and the "91" variant adds a
''' 38-character value from 31, ending right before the address. The shared functions build one line
''' of each kind.
''' </summary>
Friend Class clsQTakeoffRow

#Region "shared methods"
    ''' <summary>
    ''' variable formulas are converted into comments
    ''' </summary>
    ''' <param name="AValue">comment</param>
    ''' <param name="AAddr">addr</param>
    ''' <returns>String</returns>
    Public Shared Function VariableFormulaToString(ByVal AValue As String, ByVal AAddr As String) As String
        Dim lObject As New clsQTakeoffComment With {.Comment = AValue, .Addr = AAddr}
        Return lObject.ToString
    End Function

    ''' <summary>
    '''value formula will be converted into a dataline.
    ''' </summary>
    ''' <param name="AValue">value</param>
    ''' <param name="AAddr">addr</param>
    ''' <returns>String</returns>
    Public Shared Function ValueFormulaToString(ByVal AValue As String, ByVal AAddr As String) As String
        Dim lObject As New clsQTakeoffFormula91 With {.Value = AValue, .Addr = AAddr}
        Return lObject.ToString
    End Function

#End Region 'shared methods
End Class

Friend Class clsQTakeoffCustom

#Region "properties"
    Public Property Addr As String
#End Region 'properties

#Region "public methods"
    Public Overrides Function ToString() As String
        Dim lResult As New Text.StringBuilder(Space(80))

        With lResult
            ' Mid takes at most six characters; an Addr shorter than that makes the line shorter
            ' than 80, but the columns before 69 do not move.
            .Remove(69, 6)
            .Insert(69, Mid(Me.Addr, 1, 6))
        End With

        Return lResult.ToString
    End Function

#End Region 'public methods

End Class

Friend Class clsQTakeoffComment
    Inherits clsQTakeoffCustom

#Region "properties"
    Public Property Comment As String
#End Region 'properties

#Region "public methods"
    Public Overrides Function ToString() As String
        Dim lResult As New Text.StringBuilder(MyBase.ToString)

        With lResult
            .Remove(12, 1)
            .Insert(12, "*")
            .Remove(13, 55)
            ' PadRight then Mid give exactly 55 characters, padding short text and cutting long
            ' text, so the length stays unchanged; index 68 stays blank before the address.
            .Insert(13, Mid(Me.Comment.PadRight(55, " "c), 1, 55))
        End With

        Return lResult.ToString
    End Function
#End Region 'public methods
End Class

Friend Class clsQTakeoffFormula
    Inherits clsQTakeoffCustom

#Region "properties"
    Public Property Fn As String
#End Region 'properties

#Region "public methods"
    Public Overrides Function ToString() As String
        Dim lResult As New Text.StringBuilder(MyBase.ToString)

        With lResult
            .Remove(29, 2)
            ' Mid keeps at most two characters of Fn.
            .Insert(29, Mid(Me.Fn, 1, 2))
        End With

        Return lResult.ToString
    End Function
#End Region 'public methods
End Class

Friend Class clsQTakeoffFormula91
    Inherits clsQTakeoffFormula

#Region "properties"
    Public Property Value As String
#End Region 'properties

#Region "construction and destruction"
    Public Sub New()
        MyBase.New()
        ' Every such line carries the code "91" at index 29.
        Me.Fn = "91"
    End Sub
#End Region 'construction and destruction

#Region "public methods"
    Public Overrides Function ToString() As String
        Dim lResult As New Text.StringBuilder(MyBase.ToString)

        With lResult
            .Remove(31, 38)
            ' Exactly 38 characters: 31 + 38 = 69, so the value ends where the address begins.
            .Insert(31, Mid(Me.Value.PadRight(38, " "c), 1, 38))
        End With

        Return lResult.ToString
    End Function
#End Region 'public methods


End Class
