''' <summary>
''' Provides access to all the scenarios within the Flarenet case.
''' </summary>
Public Class IScenarios
    Implements IEnumerable

    ''' <summary>
    ''' Provides access to the active scenario.
    ''' </summary>
    Public ReadOnly Property Active() As IScenario
        Get
            Active = Scenarios.Active.Scenario
        End Get
    End Property

    ''' <summary>
    ''' Provides the ability to set the active scenario by the scenario name.
    ''' </summary>
    Public WriteOnly Property ActiveByName() As String
        Set(ByVal Value As String)
            ' The match ignores case and surrounding spaces, and the first match wins. If no
            ' scenario matches, the active scenario stays as it was.
            Dim Idx As Short

            For Idx = 1 To Scenarios.Count
                If UCase(Trim(Value)) = UCase(Trim(Scenarios(Idx).itemName)) Then
                    Scenarios.Current = Idx
                    Exit For
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Provides the ability to set the active scenario by the scenario index (1 based).
    ''' </summary>
    Public WriteOnly Property ActiveByIndex() As Short
        Set(ByVal Value As Short)
            ' The value goes straight to Scenarios.Current with no range check here.
            Scenarios.Current = Value
        End Set
    End Property


    ''' <summary>
    ''' Count provides the ability to iterate through all the scenarios in the collection.
    ''' </summary>
    Public ReadOnly Property Count() As Short
        Get
            Count = Scenarios.Count
        End Get
    End Property

    ''' <summary>
    ''' Provides direct access to a scenario by name
    ''' </summary>
    Public ReadOnly Property Item(ByVal Name As String) As IScenario
        Get
            ' Returns Nothing when no name matches, ignoring case and surrounding spaces.
            Dim mySCen As clsScenario

            For Each mySCen In Scenarios
                If UCase(Trim(Name)) = UCase(Trim(mySCen.itemName)) Then
                    Item = mySCen.Scenario
                    Exit For
                End If
            Next
        End Get
    End Property

    ''' <summary>
    ''' Provides direct access to a scenario by index (1 based)
    ''' </summary>
    Public ReadOnly Property ItemByIndex(ByVal indx As Short) As IScenario
        Get
            ItemByIndex = Scenarios(indx).Scenario
        End Get
    End Property


    ''' <summary>
    ''' Add provides the ability to add a scenario to the collection
    ''' </summary>
    Public Sub Add(Optional ByVal Name As String = "", Optional ByVal CloneIdx As Short = 1)

        ' Errors raised with source "Flarenet.Scenarios" reach the caller unchanged; any other
        ' failure is reported as "Unable To Add Scenario".
        On Error GoTo AddScenarios_err
        Dim myScen As clsScenario
        Dim entryi As Short
        Dim flg As Boolean
        Dim entrys As String

        ' CloneIdx must be 1 to Count. The default of 1 clones the first scenario.
        If CloneIdx < 1 Or CloneIdx > Scenarios.Count Then
            Err.Raise(-2147220752, "Flarenet.Scenarios", "Bad Clone Index")
        End If

        flg = False
        If IsNothing(Name) Then
            flg = True
        Else
            If Len(Trim$(Name)) = 0 Then flg = True
        End If
        ' A missing or blank name gets the first free "Scenario N". For example, with "Scenario 1"
        ' and "Scenario 2" taken, the loop stops at "Scenario 3", where Index returns -1.
        If flg Then
            entryi = 0
            Do
                entryi = entryi + 1
                entrys = "Scenario " & Format$(entryi)
            Loop While Scenarios.Index(entrys) <> -1
            Name = entrys
        End If

        myScen = New clsScenario
        ' The name is assigned after Copy, so the new name is the one that stays.
        myScen.Copy(Scenarios.Item(CloneIdx))
        myScen.itemName = Trim$(Name)
        Scenarios.Add(myScen)
        Exit Sub

AddScenarios_err:
        If Err.Source = "Flarenet.Scenarios" Then
            Err.Raise(Err.Number, Err.Source, Err.Description)
        Else
            Err.Raise(-2147220303, "Flarenet.Scenarios", "Unable To Add Scenario")
        End If
        Resume
    End Sub

    ''' <summary>
    ''' Delete provides the ability to remove a scenario from the collection
    ''' </summary>
    Public Overloads Sub Delete(ByVal Name As String)

        ' Each Err.Raise below is passed on by the handler, so those cases end the call with an
        ' error and the collection unchanged.
        On Error GoTo DeleteScenarios_err
        Dim mscenload As String
        Dim i As Short
        Dim delflg As Boolean
        Dim dum As Object

        'I Us The Little Object Reference So I Dont Have To Redesign The
        'Entire Delete Process (Since It User IDs To Do The Delete)

        If Scenarios.Count = 1 Then
            Err.Raise(-2147220743, "Flarenet.Scenarios", "Cannot Delete Only Scenario")
            Exit Sub
        End If

        'I Store The Ldscen String To Make Sure That The Active Scenario
        'Doesn't Change During A Delete
        mscenload = Scenarios.Active.itemName

        'Now I Validate The Index Type And If Not Valid I Throw It Back
        delflg = False
        ' The match ignores case and surrounding spaces, and only the first match is removed.
        For i = 1 To Scenarios.Count
            If UCase(Trim(Scenarios(i).itemName)) = UCase(Trim(Name)) Then
                delflg = True
                dum = i
                Scenarios.Remove(dum)
                i = dum
                gblDirty = True
                Exit For
            End If
        Next
        If Not delflg Then
            Err.Raise(-2147220742, "Flarenet.Scenarios", "Bad Index Type For Delete")
            Exit Sub
        Else
            ' Removal can shift indexes, so the active scenario is found again by its stored name.
            ' If the deleted scenario was the active one, scenario 1 becomes active.
            Scenarios.Current = 1
            For i = 1 To Scenarios.Count
                If Scenarios(i).itemName = mscenload Then
                    Scenarios.Current = i
                    Exit For
                End If
            Next
        End If
        Exit Sub

DeleteScenarios_err:
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    ''' <summary>
    ''' Delete provides the ability to remove a scenario from the collection
    ''' </summary>
    Public Overloads Sub DeleteByIndex(ByVal indx As Short)

        On Error GoTo DeleteScenarios_err
        Dim mscenload As String
        Dim i As Short
        Dim dum As Object
        'I Us The Little Object Reference So I Dont Have To Redesign The
        'Entire Delete Process (Since It User IDs To Do The Delete)

        If Scenarios.Count = 1 Then
            Err.Raise(-2147220743, "Flarenet.Scenarios", "Cannot Delete Only Scenario")
            Exit Sub
        End If

        'I Store The Ldscen String To Make Sure That The Active Scenario
        'Doesn't Change During A Delete
        mscenload = Scenarios.Active.itemName

        'Now I Validate The Index Type And If Not Valid I Throw It Back
        If indx > 0 And indx <= Scenarios.Count Then
            dum = indx
            Scenarios.Remove(dum)
            indx = dum
            gblDirty = True
        Else
            Err.Raise(-2147220742, "Flarenet.Scenarios", "Bad Index Type For Delete")
            Exit Sub
        End If

        ' Removal shifts indexes, so the active scenario is restored by name, falling back to
        ' scenario 1 when it was the one deleted.
        Scenarios.Current = 1
        For i = 1 To Scenarios.Count
            If Scenarios(i).itemName = mscenload Then
                Scenarios.Current = i
                Exit For
            End If
        Next

        Exit Sub

DeleteScenarios_err:
        Err.Raise(Err.Number, Err.Source, Err.Description)

    End Sub

    ''' <summary>
    ''' GetEnumerator provides access to the IEnumerator of the collection for iterating
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Scenarios.Scenarios.GetEnumerator
    End Function
End Class
