' Wraps one clsComponent, which the assembly sets through ComponentRef. Outside callers can fill
' its property data, clear it, have unknown values estimated and test whether it is complete. A
' component is complete when its name is not blank and no tested property is left at -32767.
' Clear, EstimateUnknown and IsValid replace any error with their own fixed code in the 600 range.
Option Explicit On
Imports ZenviDex.IComponent.fntCompType

Public Class IComponent
    '===============================================================================
    '>  Class:  Component
    '===============================================================================
    Private myComponent As clsComponent

    ''' <summary>
    ''' Write-only: the wrapper can be pointed at a clsComponent but never hands it back.
    ''' </summary>
    Friend WriteOnly Property ComponentRef() As clsComponent
        Set(ByVal Value As clsComponent)
            myComponent = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as True and turns False on a blank or whitespace-only name, or on any of the
    ''' seventeen tested fields still at -32767. ViscA and ViscB are not tested. For example, a
    ''' component with every field set except Tc reports False.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            On Error GoTo Errh
            IsValid = True
            If Len(Trim(myComponent.itemName)) = 0 Then IsValid = False
            If myComponent.Ha = -32767 Then IsValid = False
            If myComponent.Hb = -32767 Then IsValid = False
            If myComponent.Hc = -32767 Then IsValid = False
            If myComponent.Hd = -32767 Then IsValid = False
            If myComponent.He = -32767 Then IsValid = False
            If myComponent.Hf = -32767 Then IsValid = False
            If myComponent.MolWt = -32767 Then IsValid = False
            If myComponent.Nbp = -32767 Then IsValid = False
            If myComponent.Omega = -32767 Then IsValid = False
            If myComponent.OmegaSrk = -32767 Then IsValid = False
            If myComponent.pc = -32767 Then IsValid = False
            If myComponent.StdDensity = -32767 Then IsValid = False
            If myComponent.Tc = -32767 Then IsValid = False
            If myComponent.Vc = -32767 Then IsValid = False
            If myComponent.Vchar = -32767 Then IsValid = False
            If myComponent.S = -32767 Then IsValid = False
            If myComponent.WatsonK = -32767 Then IsValid = False
            Exit Property
Errh:
            Err.Raise(vbObjectError + 607, "Flarenet.Component", "Unable To Validate Component")
            Resume
        End Get
    End Property

    ''' <summary>
    ''' Delegates to ClearObject; any failure surfaces only as 605.
    ''' </summary>
    Public Sub Clear()
        On Error GoTo Errh
        myComponent.ClearObject()
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 605, "Flarenet.Component", "Unable To Clear Component Data")
        Resume
    End Sub

    ''' <summary>
    ''' Delegates to clsComponent.EstimateUnknown; afterwards IsValid shows whether every tested
    ''' field now holds a value.
    ''' </summary>
    Public Sub EstimateUnknown()
        On Error GoTo Errh
        myComponent.EstimateUnknown()
        Exit Sub
Errh:
        Err.Raise(vbObjectError + 606, "Flarenet.Component", "Unable Estimate Unknown Properties For Component")
        Resume
    End Sub

    ''' <summary>
    ''' The Imports of ZenviDex.IComponent.fntCompType at the top of the file lets code use these
    ''' members without qualification.
    ''' </summary>
    Public Enum fntCompType
        fntHC = 0
        fntMisc = 1
        fntAmine = 2
        fntAlcohol = 3
        fntKetone = 4
        fntAldehyde = 5
        fntEster = 6
        fntCarbacid = 7
        fntHalogen = 8
        fntNitrile = 9
        fntPheneol = 10
        fntEther = 11
    End Enum

    Private Sub Class_Terminate_Renamed()
        '==============================================================================
        '> Class: Component
        '> Method: Terminate_Renamed
        '------------------------------------------------------------------------------
        '> Purpose:  Clean up allocated memory
        '==============================================================================
        myComponent = Nothing
    End Sub

    ''' <summary>
    ''' Copies every field across without checks. It maps pcrit, Tcrit and Vcrit onto pc, Tc and Vc,
    ''' and Type onto ItemType. Values arriving as -32767 remain unset as far as IsValid is
    ''' concerned.
    ''' </summary>
    Public Sub SetInputData(ByRef compData As FNetActXComponentInputData)
        myComponent.ItemType = compData.Type
        myComponent.MolWt = compData.MolWt
        myComponent.StdDensity = compData.StdDensity
        myComponent.Nbp = compData.Nbp
        myComponent.pc = compData.pcrit
        myComponent.Tc = compData.Tcrit
        myComponent.Vc = compData.Vcrit
        myComponent.Vchar = compData.Vchar
        myComponent.Ha = compData.Ha
        myComponent.Hb = compData.Hb
        myComponent.Hc = compData.Hc
        myComponent.Hd = compData.Hd
        myComponent.He = compData.He
        myComponent.Hf = compData.Hf
        myComponent.S = compData.S
        myComponent.Omega = compData.Omega
        myComponent.OmegaSrk = compData.OmegaSrk
        myComponent.WatsonK = compData.WatsonK
        myComponent.ViscA = compData.ViscA
        myComponent.ViscB = compData.ViscB
    End Sub

End Class
