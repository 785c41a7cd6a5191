''' <summary>
''' Hold the calculated results for a pipe: a full set, and a smaller set for design use, each with
''' results for the pipe's two ends.
''' </summary>
Public Structure tPipeResult

    Public MolWtOverAll As Double
    Public MolarFlow As Double
    Public MassFlow As Double
    Public RatedFlow As Double

    Public dpF As Double
    Public dpE As Double
    Public dpA As Double

    Public FrictionFactor As Double
    Public Reynolds As Double
    Public ReynoldsUsed As Double

    Public EquivLength As Double
    Public PresFittings As Double
    Public Duty As Double
    Public HtcInt As Double
    Public HtcConvExt As Double
    Public HtcRadExt As Double
    Public HtcOverall As Double

    Public WallTemperature As Double
    Public ExtTemperature As Double
    Public TipTemperature As Double

    <VBFixedArray(1)> Public EndResults() As tPipeEndResult
    ''' <summary>
    ''' Initialize does not size PhaseResults.
    ''' </summary>
    Public PhaseResults() As tPipePhaseResult

    ''' <summary>
    ''' Must be called before EndResults is used, since a structure's array fields start as Nothing.
    ''' ReDim EndResults(1) gives two elements, indexes 0 and 1, matching VBFixedArray(1).
    ''' </summary>
    Public Sub Initialize()
        ReDim EndResults(1)
    End Sub
End Structure
Public Structure tPipeResultForDesign
    Public MolWtOverAll As Double
    Public MolarFlow As Double
    Public MassFlow As Double
    Public RatedFlow As Double

    Public dpF As Double
    Public dpE As Double
    Public dpA As Double

    Public FrictionFactor As Double

    Public EquivLength As Double
    Public PresFittings As Double
    ''' <summary>
    ''' This structure's Initialize sizes it the same way, to indexes 0 and 1.
    ''' </summary>
    <VBFixedArray(1)> Public EndResults() As tPipeEndResultForDesign
    Public Sub Initialize()
        ReDim EndResults(1)
    End Sub
End Structure
