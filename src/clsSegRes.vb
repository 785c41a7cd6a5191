' Holds the results calculated for one segment, mostly as public fields and as two-element arrays
' (index 0 and 1) reached through indexed properties. A value of -32767 marks a result as not yet
' set: the constructor and Clear write it into most results, and IsClear tests for it. Phase
' objects sit in a 2 by 5 grid that is filled only when Preferences.ViewPhaseProperties is 1, and
' Copy relies on the same setting being on for both objects. Copy and CopyEstimates move state
' between instances, and the itemName setter keeps Key as the upper-cased name.
Option Strict Off
Option Explicit On

Public Class clsSegRes
    ''' <summary>
    ''' Stored in lclVersion at construction.
    ''' </summary>
    Private Const Ver As Integer = 14

    '1.4 Add Pguess
    Private lclVersion As Integer

    ''' <summary>
    ''' Set by the itemName setter and by the two copy methods; read through the read-only Key
    ''' property.
    ''' </summary>
    Private lclKey As String
    Private lclItemName As String
    Public CanCalc As Boolean
    Public Duty As Double
    Public FrictionFactor As Double
    Public Htc As Double
    Public HtcConvExt As Double
    Public HtcInt As Double
    Public HtcRadExt As Double
    Public MassFlow As Double
    Public MolarFlow As Double
    Public MolWt As Double
    Public Noise As Double
    Public PresDrop As Double
    Public PresFriction As Double
    Public PresElevation As Double
    Public PresAcceleration As Double
    Public PresFittings As Double
    Public RatedFlow As Double
    Public Reynolds As Double
    Public SourcePres As Double
    Public EquivLength As Double
    Public WallTemperature As Double
    Public ExtTemperature As Double
    Public Estimate As Double
    ''' <summary>
    ''' Declared Short, so the Boolean False assigned to it converts to 0 under Option Strict Off.
    ''' </summary>
    Public CannotTear As Short
    Public MaxStep As Double
    Public MaxFlow As Double
    Public MinFlow As Double

    ''' <summary>
    ''' Each two-element array is indexed 0 or 1 through its property; any other index throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private lclFlowRegime(1) As Short

    'Energy - J/kg
    Private lclEnergy(1) As Double
    Private lclEnthalpyEnergy(1) As Double
    Private lclMachNo(1) As Double
    Private lclPres(1) As Double
    Private lclPresProp(1) As Double
    Private lclPresTotal(1) As Double
    Private lclPresTotalUsed(1) As Double
    Private lclRhoV2(1) As Double
    Private lclTemp(1) As Double
    Private lclTestFlow(1) As Double
    Private lclVelocity(1) As Double
    Private lclVelSupLiq(1) As Double
    Private lclVelSupVap(1) As Double
    Private lclSpeedOfSound(1) As Double

    Private lclVapourFraction(1) As Double

    'phases
    Private lclPhase(1, 4) As clsPhase

    ''' <summary>
    ''' Set to -32767 only in New; Clear never resets it.
    ''' </summary>
    Private lclSPL(1) As Double
    Private lclReynoldsUsed As Double
    Private lclMachNoUsed(1) As Double
    Private lclRhoV2Used(1) As Double
    Private lclVelocityUsed(1) As Double
    Private lclVelSupLiqUsed(1) As Double
    Private lclVelSupVapUsed(1) As Double

    'DSM input -> output flags
    Private lclProbChoked(1) As Boolean
    Private lclProbMachNo(1) As Boolean
    Public ProbNoise As Boolean
    Public ProbSource As Boolean
    Private lclProbRhoV2(1) As Boolean
    Public ProbSlugs As Boolean
    Private lclProbTemp(1) As Boolean
    Private lclProbVelLiq(1) As Boolean
    Private lclProbVelVap(1) As Boolean
    Public PresBody As Double
    Public DenBody As Double
    Public VelBody As Double

    Private lclKineticEnergy(1) As Double
    Private lclElevationEnergy(1) As Double

    ''' <summary>
    ''' Not touched by Clear, Copy or CopyEstimates, so it keeps its value across both.
    ''' </summary>
    Private lclPGuess As Double
    Public TipTemp As Double

    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        lclVersion = Ver

        Dim lclInitialise As Boolean
        lclInitialise = gblClassInitialiseNoData
        If gblClassInitialiseNoData = False Then
            Clear()

            MaxStep = -32767
            MaxFlow = -32767
            MinFlow = -32767
            Estimate = -32767
            CannotTear = False
        End If
        gblClassInitialiseNoData = lclInitialise

        ' Phase objects are created only while the preference is 1; otherwise every lclPhase slot
        ' stays Nothing.
        If Preferences.ViewPhaseProperties = 1 Then
            CreatePhaseProperties()
        End If

        gblClassInitialiseNoData = False
    End Sub

    ''' <summary>
    ''' Runs the initialiser first, then sets both SPL entries. Those entries are set even when the
    ''' global flag skipped Clear.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()

        'v5 additions
        lclSPL(0) = -32767
        lclSPL(1) = -32767
    End Sub

    Private Sub Class_Terminate_Renamed()
        Dispose()
    End Sub

    ''' <summary>
    ''' Only releases the phase grid; no other field is changed.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        DestroyPhaseProperties()
    End Sub

    ''' <summary>
    ''' Resets results to -32767 and the problem flags to False. Existing phase objects are cleared
    ''' in place rather than replaced, and empty slots are skipped. EquivLength, SPL, SpeedOfSound,
    ''' TestFlow, Pguess and the tear settings (Estimate, CannotTear, MaxStep, MaxFlow, MinFlow) are
    ''' left as they are.
    ''' </summary>
    Public Sub Clear()

        Duty = -32767
        FrictionFactor = -32767
        Htc = -32767
        HtcConvExt = -32767
        HtcRadExt = -32767
        HtcInt = -32767
        MassFlow = -32767
        MolarFlow = -32767
        Noise = -32767
        PresDrop = -32767
        PresFriction = -32767
        PresElevation = -32767
        PresAcceleration = -32767
        PresFittings = -32767
        RatedFlow = -32767
        Reynolds = -32767
        SourcePres = -32767
        MolWt = -32767
        DenBody = -32767
        PresBody = -32767
        VelBody = -32767
        WallTemperature = -32767
        ExtTemperature = -32767
        TipTemp = -32767

        lclReynoldsUsed = -32767

        'flowing results
        Dim i As Short
        For i = 0 To 1
            lclFlowRegime(i) = -32767
            lclEnergy(i) = -32767
            lclKineticEnergy(i) = -32767
            lclElevationEnergy(i) = -32767
            lclEnthalpyEnergy(i) = -32767
            lclMachNo(i) = -32767

            Dim j As Short
            For j = 0 To 4
                ' Needed because phases exist only when CreatePhaseProperties has run.
                If lclPhase(i, j) Is Nothing = False Then
                    lclPhase(i, j).Clear()
                End If
            Next
            lclPresProp(i) = -32767
            lclPres(i) = -32767
            lclPresTotal(i) = -32767
            lclPresTotalUsed(i) = -32767
            lclRhoV2(i) = -32767
            lclTemp(i) = -32767
            lclVelocity(i) = -32767
            lclVelSupLiq(i) = -32767
            lclVelSupVap(i) = -32767
            lclVapourFraction(i) = -32767

            lclMachNoUsed(i) = -32767
            lclRhoV2Used(i) = -32767
            lclVelocityUsed(i) = -32767
            lclVelSupLiqUsed(i) = -32767
            lclVelSupVapUsed(i) = -32767
        Next i

        ProbSlugs = False
        ProbNoise = False
        ProbSource = False
        For i = 0 To 1
            lclProbChoked(i) = False
            lclProbMachNo(i) = False

            lclProbRhoV2(i) = False
            lclProbTemp(i) = False
            lclProbVelLiq(i) = False
            lclProbVelVap(i) = False
        Next i

    End Sub

    ''' <summary>
    ''' Copies only the name, key and tear settings, so all calculated results on this object stay
    ''' as they are.
    ''' </summary>
    Public Sub CopyEstimates(ByRef From As clsSegRes)

        With From
            ' The itemName setter has already derived a key by upper-casing the name. The next
            ' line then replaces it with the source's stored Key.
            itemName = .itemName
            lclKey = .Key
            Estimate = .Estimate
            CannotTear = .CannotTear
            MaxStep = .MaxStep
            MaxFlow = .MaxFlow
            MinFlow = .MinFlow
        End With

    End Sub

    ''' <summary>
    ''' Copies the name, key, tear settings and most results from From. KineticEnergy,
    ''' ElevationEnergy, SpeedOfSound, TestFlow, SPL, Pguess, TipTemp, PresBody, DenBody, VelBody
    ''' and CanCalc are not copied. There is no error handler here, so any failure goes back to the
    ''' caller.
    ''' </summary>
    Public Sub Copy(ByRef From As clsSegRes)

        Dim i As Short, j As Short

        'haven't we copied a load of junk?
        With From
            itemName = .itemName
            lclKey = .Key

            Duty = .Duty
            EquivLength = .EquivLength
            FrictionFactor = .FrictionFactor
            Htc = .Htc
            HtcConvExt = .HtcConvExt
            HtcRadExt = .HtcRadExt
            HtcInt = .HtcInt
            MassFlow = .MassFlow
            MolarFlow = .MolarFlow
            Noise = .Noise
            PresDrop = .PresDrop
            PresFriction = .PresFriction
            PresElevation = .PresElevation
            PresAcceleration = .PresAcceleration
            PresFittings = .PresFittings
            RatedFlow = .RatedFlow
            Reynolds = .Reynolds
            SourcePres = .SourcePres
            MolWt = .MolWt
            Estimate = .Estimate
            CannotTear = .CannotTear
            WallTemperature = .WallTemperature
            ExtTemperature = .ExtTemperature
            MaxStep = .MaxStep
            MaxFlow = .MaxFlow
            MinFlow = .MinFlow

            lclReynoldsUsed = .ReynoldsUsed

            For i = 0 To 1
                lclFlowRegime(i) = .FlowRegime(i)
                lclEnergy(i) = .Energy(i)
                lclEnthalpyEnergy(i) = .EnthalpyEnergy(i)
                lclMachNo(i) = .MachNo(i)

                ' When the preference is 1, both this object and From must already hold all ten
                ' phase objects. Calling Copy on a Nothing slot throws NullReferenceException.
                ' Phase data is copied into the existing objects, not shared by reference.
                If Preferences.ViewPhaseProperties = 1 Then
                    For j = 0 To 4
                        lclPhase(i, j).Copy(.Phase(i, j))
                    Next j
                End If

                lclPres(i) = .Pres(i)
                lclPresProp(i) = .PresProp(i)
                lclPresTotal(i) = .PresTotal(i)
                lclPresTotalUsed(i) = .PresTotalUsed(i)
                lclRhoV2(i) = .RhoV2(i)
                lclTemp(i) = .Temp(i)
                lclVelocity(i) = .Velocity(i)
                lclVelSupLiq(i) = .VelSupLiq(i)
                lclVelSupVap(i) = .VelSupVap(i)

                lclVapourFraction(i) = .VapourFraction(i)

                lclMachNoUsed(i) = .MachNoUsed(i)
                lclRhoV2Used(i) = .RhoV2Used(i)
                lclVelocityUsed(i) = .VelocityUsed(i)
                lclVelSupLiqUsed(i) = .VelSupLiqUsed(i)
                lclVelSupVapUsed(i) = .VelSupVapUsed(i)
            Next i

            ProbSlugs = .ProbSlugs
            ProbNoise = .ProbNoise
            ProbSource = .ProbSource
            For i = 0 To 1
                lclProbChoked(i) = .ProbChoked(i)
                lclProbMachNo(i) = .ProbMachNo(i)

                lclProbRhoV2(i) = .ProbRhoV2(i)
                lclProbTemp(i) = .ProbTemp(i)
                lclProbVelLiq(i) = .ProbVelLiq(i)
                lclProbVelVap(i) = .ProbVelVap(i)
            Next i
        End With
    End Sub

    ''' <summary>
    ''' Replaces all ten slots with new clsPhase objects, dropping any that were there. Cooperate is
    ''' called once before each one is created.
    ''' </summary>
    Public Sub CreatePhaseProperties()
        Dim i As Integer, j As Integer
        For i = 0 To 1
            For j = 0 To 4
                Cooperate()

                lclPhase(i, j) = New clsPhase
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Sets every slot back to Nothing. Phase and Copy then find no objects until
    ''' CreatePhaseProperties runs again.
    ''' </summary>
    Public Sub DestroyPhaseProperties()
        Dim i As Integer, j As Integer
        For i = 0 To 1
            For j = 0 To 4
                If lclPhase(i, j) Is Nothing = False Then
                    lclPhase(i, j) = Nothing
                End If
            Next j
        Next i
    End Sub

    Public Property Pguess() As Double
        Get
            Pguess = lclPGuess
        End Get
        Set(ByVal Value As Double)
            lclPGuess = Value
        End Set
    End Property

    ''' <summary>
    ''' Because this is the Default property, res(1) means the same as res.Energy(1).
    ''' </summary>
    Default Public Property Energy(ByVal Index As Short) As Double
        Get
            Energy = lclEnergy(Index)
        End Get
        Set(ByVal Value As Double)
            lclEnergy(Index) = Value
        End Set
    End Property

    Public Property MachNo(ByVal Index As Short) As Double
        Get
            MachNo = lclMachNo(Index)
        End Get
        Set(ByVal Value As Double)
            lclMachNo(Index) = Value
        End Set
    End Property

    Public Property FlowRegime(ByVal Index As Short) As Short
        Get
            FlowRegime = lclFlowRegime(Index)
        End Get
        Set(ByVal Value As Short)
            lclFlowRegime(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the name also sets Key to its upper-case form, for example "Seg1" gives "SEG1".
    ''' Names that differ only in case therefore share a key.
    ''' </summary>
    Public Property itemName() As String
        Get
            itemName = lclItemName
        End Get
        Set(ByVal Value As String)
            lclItemName = Value
            lclKey = UCase(lclItemName)
        End Set
    End Property

    ''' <summary>
    ''' j defaults to 0, so Phase(1) returns lclPhase(1, 0). The getter returns Nothing for slots
    ''' that were never created.
    ''' </summary>
    Public Property Phase(ByVal i As Short, Optional ByVal j As Short = 0) As clsPhase
        Get
            Phase = lclPhase(i, j)
        End Get
        Set(ByVal Value As clsPhase)
            lclPhase(i, j) = Value
        End Set
    End Property

    Public Property Pres(ByVal Index As Short) As Double
        Get
            Pres = lclPres(Index)
        End Get
        Set(ByVal Value As Double)
            lclPres(Index) = Value
        End Set
    End Property

    Public Property PresProp(ByVal Index As Short) As Double
        Get
            PresProp = lclPresProp(Index)
        End Get
        Set(ByVal Value As Double)
            lclPresProp(Index) = Value
        End Set
    End Property

    Public Property PresTotal(ByVal Index As Short) As Double
        Get
            PresTotal = lclPresTotal(Index)
        End Get
        Set(ByVal Value As Double)
            lclPresTotal(Index) = Value
        End Set
    End Property

    Public Property PresTotalUsed(ByVal Index As Short) As Double
        Get
            PresTotalUsed = lclPresTotalUsed(Index)
        End Get
        Set(ByVal Value As Double)
            lclPresTotalUsed(Index) = Value
        End Set
    End Property

    Public Property ProbChoked(ByVal Index As Short) As Boolean
        Get
            ProbChoked = lclProbChoked(Index)
        End Get
        Set(ByVal Value As Boolean)
            lclProbChoked(Index) = Value
        End Set
    End Property

    Public Property ProbMachNo(ByVal Index As Short) As Boolean
        Get
            ProbMachNo = lclProbMachNo(Index)
        End Get
        Set(ByVal Value As Boolean)
            lclProbMachNo(Index) = Value
        End Set
    End Property

    Public Property ProbRhoV2(ByVal Index As Short) As Boolean
        Get
            ProbRhoV2 = lclProbRhoV2(Index)
        End Get
        Set(ByVal Value As Boolean)
            lclProbRhoV2(Index) = Value
        End Set
    End Property

    Public Property ProbTemp(ByVal Index As Short) As Boolean
        Get
            ProbTemp = lclProbTemp(Index)
        End Get
        Set(ByVal Value As Boolean)
            lclProbTemp(Index) = Value
        End Set
    End Property

    Public Property ProbVelLiq(ByVal Index As Short) As Boolean
        Get
            ProbVelLiq = lclProbVelLiq(Index)
        End Get
        Set(ByVal Value As Boolean)
            lclProbVelLiq(Index) = Value
        End Set
    End Property

    Public Property ProbVelVap(ByVal Index As Short) As Boolean
        Get
            ProbVelVap = lclProbVelVap(Index)
        End Get
        Set(ByVal Value As Boolean)
            lclProbVelVap(Index) = Value
        End Set
    End Property

    Public Property VapourFraction(ByVal Index As Short) As Double
        Get
            VapourFraction = lclVapourFraction(Index)
        End Get
        Set(ByVal Value As Double)
            lclVapourFraction(Index) = Value
        End Set
    End Property

    Public Property RhoV2(ByVal Index As Short) As Double
        Get
            RhoV2 = lclRhoV2(Index)
        End Get
        Set(ByVal Value As Double)
            lclRhoV2(Index) = Value
        End Set
    End Property

    Public Property Temp(ByVal Index As Short) As Double
        Get
            Temp = lclTemp(Index)
        End Get
        Set(ByVal Value As Double)
            lclTemp(Index) = Value
        End Set
    End Property

    Public Property SpeedOfSound(ByVal Index As Short) As Double
        Get
            SpeedOfSound = lclSpeedOfSound(Index)
        End Get
        Set(ByVal Value As Double)
            lclSpeedOfSound(Index) = Value
        End Set
    End Property

    Public Property TestFlow(ByVal Index As Short) As Double
        Get
            TestFlow = lclTestFlow(Index)
        End Get
        Set(ByVal Value As Double)
            lclTestFlow(Index) = Value
        End Set
    End Property

    Public Property Velocity(ByVal Index As Short) As Double
        Get
            Velocity = lclVelocity(Index)
        End Get
        Set(ByVal Value As Double)
            lclVelocity(Index) = Value
        End Set
    End Property

    Public Property VelSupLiq(ByVal Index As Short) As Double
        Get
            VelSupLiq = lclVelSupLiq(Index)
        End Get
        Set(ByVal Value As Double)
            lclVelSupLiq(Index) = Value
        End Set
    End Property

    Public Property VelSupVap(ByVal Index As Short) As Double
        Get
            VelSupVap = lclVelSupVap(Index)
        End Get
        Set(ByVal Value As Double)
            lclVelSupVap(Index) = Value
        End Set
    End Property

    Public Property KineticEnergy(ByVal Index As Short) As Double
        Get
            KineticEnergy = lclKineticEnergy(Index)
        End Get
        Set(ByVal Value As Double)
            lclKineticEnergy(Index) = Value
        End Set
    End Property

    Public Property ElevationEnergy(ByVal Index As Short) As Double
        Get
            ElevationEnergy = lclElevationEnergy(Index)
        End Get
        Set(ByVal Value As Double)
            lclElevationEnergy(Index) = Value
        End Set
    End Property

    Public Property EnthalpyEnergy(ByVal Index As Short) As Double
        Get
            EnthalpyEnergy = lclEnthalpyEnergy(Index)
        End Get
        Set(ByVal Value As Double)
            lclEnthalpyEnergy(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so outside the class the key changes only through itemName, Copy or
    ''' CopyEstimates.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Key = lclKey
        End Get
    End Property

    ''' <summary>
    ''' Tests MolWt alone. After Clear it returns True. Setting MolWt to any other value, such as
    ''' 18, makes it False even if every other result is still -32767. Because Copy carries MolWt
    ''' over, the copy reports the same state as its source.
    ''' </summary>
    Public ReadOnly Property IsClear() As Boolean
        Get
            On Error Resume Next
            If MolWt = -32767 Then
                IsClear = True
            Else
                IsClear = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Single value rather than a two-element array. Clear resets it and Copy carries it over.
    ''' </summary>
    Public Property ReynoldsUsed() As Double
        Get
            ReynoldsUsed = lclReynoldsUsed
        End Get
        Set(ByVal Value As Double)
            lclReynoldsUsed = Value
        End Set
    End Property

    ''' <summary>
    ''' Same 0/1 indexing as MachNo. These "Used" arrays are stored separately from their base
    ''' values, and Clear and Copy handle each set independently.
    ''' </summary>
    Public Property MachNoUsed(ByVal Index As Short) As Double
        Get
            MachNoUsed = lclMachNoUsed(Index)
        End Get
        Set(ByVal Value As Double)
            lclMachNoUsed(Index) = Value
        End Set
    End Property

    Public Property RhoV2Used(ByVal Index As Short) As Double
        Get
            RhoV2Used = lclRhoV2Used(Index)
        End Get
        Set(ByVal Value As Double)
            lclRhoV2Used(Index) = Value
        End Set
    End Property

    Public Property VelocityUsed(ByVal Index As Short) As Double
        Get
            VelocityUsed = lclVelocityUsed(Index)
        End Get
        Set(ByVal Value As Double)
            lclVelocityUsed(Index) = Value
        End Set
    End Property

    Public Property VelSupLiqUsed(ByVal Index As Short) As Double
        Get
            VelSupLiqUsed = lclVelSupLiqUsed(Index)
        End Get
        Set(ByVal Value As Double)
            lclVelSupLiqUsed(Index) = Value
        End Set
    End Property

    Public Property VelSupVapUsed(ByVal Index As Short) As Double
        Get
            VelSupVapUsed = lclVelSupVapUsed(Index)
        End Get
        Set(ByVal Value As Double)
            lclVelSupVapUsed(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at -32767 from New. Clear does not reset it and Copy does not copy it, so it keeps
    ''' whatever was last set on this instance.
    ''' </summary>
    Public Property SPL(ByVal Index As Short) As Double
        Get
            SPL = lclSPL(Index)
        End Get
        Set(ByVal Value As Double)
            lclSPL(Index) = Value
        End Set
    End Property
End Class
