' Supplies loss coefficients (K values) for a tee's flow paths, both when two streams merge into
' one outlet and when one inlet divides into two, using three sources: fixed tables, Miller-style
' lookups through getK13/getK23, and Gardel-style formulas through GardelK13/GardelK23. The mixer
' functions take the branch from InCon(Index) and the single outlet outCon(1). The split functions
' take it from the single inlet InCon(1) and outCon(Index). The Miller functions can extend past
' their data range by curve fitting or by calling the matching Gardel function, and they raise the
' shared BadMiller/BadGardel flags on unsupported port pairs. BodyDiameter picks the pipe bore
' used as the tee's body size.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class clsTee
    Implements IUnitOp

    ''' <summary>
    ''' Fixed-table coefficient for one merging branch, chosen by which connection the inlet and
    ''' outlet sit on and whether Angle is 3. For example, inlet on connection 0, outlet on 1 and
    ''' Angle 3 gives 0.38; any other angle gives 0.5. A pairing not listed, such as inlet and
    ''' outlet on the same connection, leaves the Double default of 0.
    ''' </summary>
    Private Function TeeKasMixer(ByVal Index As Short, ByRef InCon() As Short, ByRef outCon() As Short, _
       ByVal Angle As Short) As Double

        ' Runtime errors, for example an Index outside InCon, are suppressed, so the caller gets
        ' whatever value was assigned before the failure.
        On Error Resume Next
        Select Case InCon(Index)
            Case 0 ' in
                Select Case outCon(1)
                    Case 1 ' a
                        If Angle = 3 Then
                            TeeKasMixer = 0.38
                        Else
                            TeeKasMixer = 0.5
                        End If
                    Case 2 ' b
                        If Angle = 3 Then
                            TeeKasMixer = 1.37
                        Else
                            TeeKasMixer = 1.37
                        End If
                End Select
            Case 2 ' a
                Select Case outCon(1)
                    Case 0 ' in
                        If Angle = 3 Then
                            TeeKasMixer = 1.37
                        Else
                            TeeKasMixer = 1.37
                        End If
                    Case 1 ' a
                        If Angle = 3 Then
                            TeeKasMixer = 1.37
                        Else
                            TeeKasMixer = 0.76
                        End If
                End Select
            Case 1 ' b
                Select Case outCon(1)
                    Case 0 ' in
                        If Angle = 3 Then
                            TeeKasMixer = 0.38
                        Else
                            TeeKasMixer = 0.5
                        End If
                    Case 2 ' b
                        If Angle = 3 Then
                            TeeKasMixer = 1.37
                        Else
                            TeeKasMixer = 0.76
                        End If
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Miller-style coefficient for a merging branch. Lowside and Highside report whether the
    ''' looked-up K sits at or below K3, or at or above K2. Extrapolate 0 keeps the lookup, 1 adds a
    ''' curve fit on the high side, and any other positive value replaces the result with the Gardel
    ''' estimate.
    ''' </summary>
    Private Function TeeMillerKasMixer(ByVal Index As Short, ByRef InCon() As Short, ByRef outCon() As Short, _
        ByVal Angle As Short, ByVal ar As Double, ByVal Qr As Double, ByVal Iab As Short, _
            ByVal Extrapolate As Short, ByRef Lowside As Boolean, ByRef Highside As Boolean) As Double

        Dim Ang As Short
        Dim K1, K2, K3 As Double
        Dim N As Short
        Dim Outlet As Short

        On Error Resume Next
        ' Preset so that any port pairing the Select does not handle, or a lookup that never
        ' assigns, returns BadMillerK. BadMiller is raised alongside it.
        TeeMillerKasMixer = BadMillerK
        Select Case outCon(1)
            Case 1 ' (A)
                Select Case InCon(Index)
                    Case 0 ' in- (A)
                        ' Angle is passed through unchanged when the outlet is connection 1, but
                        ' mirrored as 6 - Angle when the outlet is connection 0.
                        Ang = Angle
                        ' The code relies on this call to fill the result, the status N and the
                        ' bounds K2/K3. Outlet records which lookup was used so the extrapolation
                        ' below can repeat it.
                        getK23(ar, Qr, Ang, -1, TeeMillerKasMixer, MillerMode, Iab, N, K2, K3)


                        Outlet = 2
                    Case 2 ' in A-(B)
                        Ang = Angle
                        getK13(ar, Qr, Ang, -1, TeeMillerKasMixer, MillerMode, Iab, N, _
                             K2, K3)


                        Outlet = 1
                    Case Else
                        BadMiller = True
                End Select
            Case 0 ' (IN)
                Select Case InCon(Index)
                    Case 1 ' b
                        ' Mirroring the angle, for example 2 becomes 4 while 3 stays 3, lets the
                        ' same lookups serve flow in the other direction.
                        Ang = 6 - Angle
                        getK23(ar, Qr, Ang, -1, TeeMillerKasMixer, MillerMode, Iab, N, K2, K3)


                        Outlet = 2
                    Case 2 ' a
                        Ang = 6 - Angle
                        getK13(ar, Qr, Ang, -1, TeeMillerKasMixer, MillerMode, Iab, N, _
                             K2, K3)

                        Outlet = 1
                    Case Else
                        BadMiller = True
                End Select
            Case Else
                BadMiller = True
        End Select

        ' Range flags and extrapolation are only evaluated when the lookup reported status 0 and
        ' no unsupported pairing was seen. Otherwise the flags keep their incoming values.
        If N = 0 And Not BadMiller Then
            Lowside = False
            Highside = False
            If TeeMillerKasMixer <= K3 Then
                Lowside = True
            ElseIf TeeMillerKasMixer >= K2 Then
                Highside = True
            End If
            If Extrapolate > 0 Then
                If Extrapolate = 1 Then
                    If Highside Then


                        Dim i11, i12, AR1, AR2, dKdAR, ar0 As Double
                        Dim K11, K21 As Double
                        Dim i1 As Short
                        AR1 = ar
                        ' Steps the area ratio up by 2% at a time, repeating the same lookup until
                        ' it reports status 1. The loop exits only when that status appears.
                        Do
                            AR1 = AR1 * 1.02
                            If Outlet = 1 Then
                                getK13(AR1, Qr, Ang, -1, K11, MillerMode, Iab, i1, i11, i12)
                            Else
                                getK23(AR1, Qr, Ang, -1, K11, MillerMode, Iab, i1, i11, i12)
                            End If
                        Loop Until i1 = 1 'out of range
                        ' A second sample 0.1 beyond the first gives two points for fitting K =
                        ' dKdAR / ar^2 + ar0.
                        AR2 = AR1 + 0.1
                        If Outlet = 1 Then
                            getK13(AR2, Qr, Ang, -1, K21, MillerMode, Iab, i1, i11, i12)
                        Else
                            getK23(AR2, Qr, Ang, -1, K21, MillerMode, Iab, i1, i11, i12)
                        End If

                        ' Slope against 1/ar^2. For example, K11 = 1.0 at AR1 = 2 and K21 = 0.9 at
                        ' AR2 = 2.1 give (0.9 - 1.0) / (0.22676 - 0.25), which is about 4.303.
                        dKdAR = (K21 - K11) / ((1 / (AR2 ^ 2)) - (1 / (AR1 ^ 2)))
                        ar0 = K11 - dKdAR * 1 / (AR1 ^ 2)
                        ' Continuing the example, ar0 = 1.0 - 4.303 * 0.25, about -0.0757. At ar =
                        ' 1.5 this gives K1 = 4.303 * 0.4444 - 0.0757, about 1.837.
                        K1 = dKdAR * 1 / (ar ^ 2) + ar0
                        ' The fitted value can only raise the coefficient, never lower the
                        ' looked-up one.
                        If K1 > TeeMillerKasMixer Then TeeMillerKasMixer = K1
                    Else
                        ' gets this from the straight line in range case
                    End If
                Else
                    'extrapolate using gardel method
                    TeeMillerKasMixer = TeeGardelKasMixer(Index, InCon, outCon, Angle, ar, Qr)
                End If
            End If
        End If

        ' Coefficients are clamped at zero, which covers a negative BadMillerK or a negative
        ' fitted or Gardel value.
        If TeeMillerKasMixer < 0.0# Then TeeMillerKasMixer = 0.0#

    End Function
    ''' <summary>
    ''' Gardel-style coefficient for a merging branch. Port pairs and angle mirroring match
    ''' TeeMillerKasMixer, but there is no range check or extrapolation. Unsupported pairs set
    ''' BadGardel and return 0.
    ''' </summary>
    Private Function TeeGardelKasMixer(ByVal Index As Short, ByRef InCon() As Short, _
    ByRef outCon() As Short, ByVal Angle As Short, ByVal ar As Double, ByVal Qr As Double) As Double

        Dim Ang As Short

        On Error Resume Next
        TeeGardelKasMixer = 0#
        Select Case outCon(1)
            Case 1
                Select Case InCon(Index)
                    Case 0 ' in (a)
                        Ang = Angle
                        TeeGardelKasMixer = GardelK23(ar, Qr, Ang, -1)
                    Case 2 ' a (in)
                        Ang = Angle
                        TeeGardelKasMixer = GardelK13(ar, Qr, Ang, -1)
                    Case Else
                        BadGardel = True
                End Select
            Case 0
                Select Case InCon(Index)
                    Case 1 ' b
                        ' The same 6 - Angle mirroring as the Miller version, so the two methods
                        ' are evaluated for the same geometry when one replaces the other.
                        Ang = 6 - Angle
                        TeeGardelKasMixer = GardelK23(ar, Qr, Ang, -1)
                    Case 2 ' in
                        Ang = 6 - Angle
                        TeeGardelKasMixer = GardelK13(ar, Qr, Ang, -1)
                    Case Else
                        BadGardel = True
                End Select
            Case Else
                BadGardel = True
        End Select

        If TeeGardelKasMixer < 0.0# Then TeeGardelKasMixer = 0.0#
    End Function


    ''' <summary>
    ''' Split counterpart of TeeKasMixer with the same table values. Here the single inlet InCon(1)
    ''' and the outlet being evaluated, outCon(Index), select the entry.
    ''' </summary>
    Private Function TeeKasSplit(ByVal Index As Short, ByRef InCon() As Short, ByRef outCon() As Short, _
        ByVal Angle As Short) As Double

        On Error Resume Next
        Select Case InCon(1)
            Case 0 ' in
                Select Case outCon(Index)
                    Case 1 ' a
                        If Angle = 3 Then
                            TeeKasSplit = 0.38
                        Else
                            TeeKasSplit = 0.5
                        End If
                    Case 2 ' b
                        If Angle = 3 Then
                            TeeKasSplit = 1.37
                        Else
                            TeeKasSplit = 1.37
                        End If
                End Select
            Case 2 ' a
                Select Case outCon(Index)
                    Case 0 ' in
                        If Angle = 3 Then
                            TeeKasSplit = 1.37
                        Else
                            TeeKasSplit = 1.37
                        End If
                    Case 1 ' a
                        If Angle = 3 Then
                            TeeKasSplit = 1.37
                        Else
                            TeeKasSplit = 0.76
                        End If
                End Select
            Case 1 ' b
                Select Case outCon(Index)
                    Case 0 ' in
                        If Angle = 3 Then
                            TeeKasSplit = 0.38
                        Else
                            TeeKasSplit = 0.5
                        End If
                    Case 2 ' b
                        If Angle = 3 Then
                            TeeKasSplit = 1.37
                        Else
                            TeeKasSplit = 0.76
                        End If
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Miller-style coefficient for one outlet of a dividing flow. It follows TeeMillerKasMixer
    ''' step for step, but swaps the roles of InCon and outCon and passes 0 instead of -1 as the
    ''' fourth argument to each lookup.
    ''' </summary>
    Private Function TeeMillerKasSplit(ByVal Index As Short, ByRef InCon() As Short, ByRef outCon() As Short, _
        ByVal Angle As Short, ByVal ar As Double, ByVal Qr As Double, ByVal Iab As Short, _
        ByVal Extrapolate As Short, ByRef Lowside As Boolean, ByRef Highside As Boolean) As Double

        Dim Ang As Short
        Dim K1, K2, K3 As Double
        Dim N As Short
        Dim Outlet As Short

        On Error Resume Next
        TeeMillerKasSplit = BadMillerK
        ' The inlet connection picks the branch group here, where the mixer version uses the
        ' outlet connection.
        Select Case InCon(1)
            Case 1 ' (A)
                Select Case outCon(Index)
                    Case 0 ' in- (A)
                        Ang = Angle
                        getK23(ar, Qr, Ang, 0, TeeMillerKasSplit, MillerMode, Iab, N, K2, K3)
                        Outlet = 2
                    Case 2 ' in A-(B)
                        Ang = Angle
                        getK13(ar, Qr, Ang, 0, TeeMillerKasSplit, MillerMode, Iab, N, K2, K3)
                        Outlet = 1
                    Case Else
                        BadMiller = True
                End Select
            Case 0 ' (IN)
                Select Case outCon(Index)
                    Case 1 ' b
                        Ang = 6 - Angle
                        getK23(ar, Qr, Ang, 0, TeeMillerKasSplit, MillerMode, Iab, N, K2, K3)
                        Outlet = 2
                    Case 2 ' a
                        Ang = 6 - Angle
                        getK13(ar, Qr, Ang, 0, TeeMillerKasSplit, MillerMode, Iab, N, K2, K3)
                        Outlet = 1
                    Case Else
                        BadMiller = True
                End Select
            Case Else
                BadMiller = True
        End Select
        ' Status 0 from the lookup and no BadMiller are required before the range flags are set or
        ' any extrapolation is tried.
        If N = 0 And Not BadMiller Then
            Lowside = False
            Highside = False
            If TeeMillerKasSplit <= K3 Then
                Lowside = True
            ElseIf TeeMillerKasSplit >= K2 Then
                Highside = True
            End If
            If Extrapolate > 0 Then
                If Extrapolate = 1 Then
                    If Highside Then

                        'get extrapolated values
                        Dim i11, i12, AR1, AR2, dKdAR, ar0 As Double
                        Dim K11, K21 As Double
                        Dim i1 As Short
                        AR1 = ar
                        ' Same 2% stepping as the mixer version, and it likewise ends only when
                        ' the lookup reports status 1.
                        Do
                            AR1 = AR1 * 1.02
                            If Outlet = 1 Then
                                getK13(AR1, Qr, Ang, 0, K11, MillerMode, Iab, i1, i11, i12)
                            Else
                                getK23(AR1, Qr, Ang, 0, K11, MillerMode, Iab, i1, i11, i12)
                            End If
                        Loop Until i1 = 1 'out of range
                        AR2 = AR1 + 0.1
                        If Outlet = 1 Then
                            getK13(AR2, Qr, Ang, 0, K21, MillerMode, Iab, i1, i11, i12)
                        Else
                            getK23(AR2, Qr, Ang, 0, K21, MillerMode, Iab, i1, i11, i12)
                        End If

                        ' Same two-point fit in 1/ar^2 as the mixer version, evaluated back at the
                        ' original ar.
                        dKdAR = (K21 - K11) / ((1 / (AR2 ^ 2)) - (1 / (AR1 ^ 2)))
                        ar0 = K11 - dKdAR * 1 / (AR1 ^ 2)
                        K1 = dKdAR * 1 / (ar ^ 2) + ar0
                        ' As in the mixer version, the fit is used only when it exceeds the
                        ' looked-up coefficient.
                        If K1 > TeeMillerKasSplit Then TeeMillerKasSplit = K1
                    Else
                        ' gets this from the straight line in range case
                    End If
                Else
                    'extrapolate using gardel method
                    TeeMillerKasSplit = TeeGardelKasSplit(Index, InCon, outCon, Angle, ar, Qr)
                End If
            End If
        End If

        ' Zero floor, matching every other coefficient function in this class.
        If TeeMillerKasSplit < 0.0# Then TeeMillerKasSplit = 0.0#

    End Function
    ''' <summary>
    ''' Gardel-style split coefficient, mirroring TeeGardelKasMixer with roles of inlet and outlet
    ''' swapped and 0 passed as the fourth argument to the Gardel formulas.
    ''' </summary>
    Private Function TeeGardelKasSplit(ByVal Index As Short, ByRef InCon() As Short, _
    ByRef outCon() As Short, ByVal Angle As Short, ByVal ar As Double, ByVal Qr As Double) As Double

        Dim Ang As Short

        On Error Resume Next
        TeeGardelKasSplit = 0#
        Select Case InCon(1)
            Case 1
                Select Case outCon(Index)
                    Case 0 ' in (a)
                        Ang = Angle
                        TeeGardelKasSplit = GardelK23(ar, Qr, Ang, 0)
                    Case 2 ' a (in)
                        Ang = Angle
                        TeeGardelKasSplit = GardelK13(ar, Qr, Ang, 0)
                    Case Else
                        BadGardel = True
                End Select
            Case 0
                Select Case outCon(Index)
                    Case 1 ' b
                        Ang = 6 - Angle
                        TeeGardelKasSplit = GardelK23(ar, Qr, Ang, 0)
                    Case 2 ' in
                        Ang = 6 - Angle
                        TeeGardelKasSplit = GardelK13(ar, Qr, Ang, 0)
                    Case Else
                        BadGardel = True
                End Select
            Case Else
                BadGardel = True
        End Select

        If TeeGardelKasSplit < 0.0# Then TeeGardelKasSplit = 0.0#
    End Function

    ''' <summary>
    ''' Returns the internal diameter of the connection named by BodyMatches when that connection
    ''' has a pipe. Otherwise it returns the largest internal diameter among connections 0 to 2, or
    ''' 0 when none has a pipe.
    ''' </summary>
    Private Function BodyDiameter() As Double

        Dim lcl As clsPipe
        Dim di As Short
        On Error Resume Next
        ' A BodyMatches of 3 skips the direct lookup and goes to the largest-bore search.
        If BodyMatches <> 3 Then
            lcl = lclConnections(BodyMatches).Con
            If Not lcl Is Nothing Then
                BodyDiameter = lcl.Internal
                Exit Function
            End If
        End If
        ' The direct choice failed or was skipped, so the running maximum starts from 0.
        BodyDiameter = 0
        For di = 0 To 2
            lcl = lclConnections(di).Con
            If Not lcl Is Nothing Then
                If lcl.Internal > BodyDiameter Then BodyDiameter = lcl.Internal
            End If
        Next di
    End Function

End Class
