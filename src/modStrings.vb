''' <summary>
''' Names the numeric identifiers of string resources, and holds a helper that turns a caption into
''' an Integer only when the caption is exactly that number's text. The constants have no declared
''' type, so each takes the type of its whole-number literal; most sit between 11000 and 11056, with
''' 10000, 10001 and 25604 apart.
''' </summary>
Module modStrings
    ' String Resource Cross Reference
    Public Const strAlreadyInDatabase = 11025
    Public Const strBadFileHeader = 11024
    Public Const strBothTempDuty = 11053
    Public Const strDuplicateName = 11047
    Public Const strEitherTempDuty = 11052
    Public Const strErrorSaving = 11036
    Public Const strErrorOpening = 11037
    Public Const strInvalidAcentric = 11013
    Public Const strInvalidAngle = 11000
    Public Const strInvalidAnglePlusLength = 11002
    Public Const strInvalidAngleOrLength = 11003
    Public Const strInvalidBackupFrequency = 11022
    Public Const strInvalidConductivity = 11051
    Public Const strInvalidDamper = 11042
    Public Const strInvalidDuty = 11049
    Public Const strInvalidElements = 11048
    Public Const strInvalidElevation = 11054
    Public Const strInvalidEnthalpy = 11014
    Public Const strInvalidFileName = 11055
    Public Const strInvalidFitting = 11027
    Public Const strInvalidID = 11026
    Public Const strInvalidInternalDiameter = 11030
    Public Const strInvalidIterations = 11040
    Public Const strInvalidLength = 11001
    Public Const strInvalidLossCoefficient = 11056
    Public Const strInvalidMach = 11018
    Public Const strInvalidMolWt = 11005
    Public Const strInvalidMultiplier = 11046
    Public Const strInvalidName = 11004
    Public Const strInvalidNbp = 11006
    Public Const strInvalidNoise = 11021
    Public Const strInvalidNominalDiameter = 11028
    Public Const strInvalidOldPassword = 11032
    Public Const strInvalidNewPassword = 11033
    Public Const strInvalidPasswordMatch = 11034
    Public Const strInvalidPassword = 11035
    Public Const strInvalidPc = 11009
    Public Const strInvalidPressure = 11038
    Public Const strInvalidRv2 = 11020
    Public Const strInvalidStdDensity = 11007
    Public Const strInvalidRoughness = 11023
    Public Const strInvalidSchedule = 11029
    Public Const strInvalidSystemBackPressure = 11017
    Public Const strInvalidTc = 11010
    Public Const strInvalidTemperature = 11039
    Public Const strInvalidThickness = 11050
    Public Const strInvalidTolerance = 11041
    Public Const strInvalidVc = 11011
    Public Const strInvalidVchar = 11012
    Public Const strInvalidVelocity = 11019
    Public Const strInvalidWindSpeed = 11045
    Public Const strInvalidViscosity = 11015
    Public Const strInvalidWallThickness = 11031
    Public Const strInvalidWatsonK = 11008
    Public Const strMissingPipeClassEntry = 11043
    Public Const strMissingPipeDatabase = 11044
    Public Const strNoHelp = 10001
    Public Const strNotYetImplemented = 10000
    Public Const strFileSaveNow = 25604

    ''' <summary>
    ''' Val reads the leading number and CStr writes it back, so a caption counts only if the round
    ''' trip gives the same trimmed text. "12" gives 12, while "12a", "012" and "3.7" give 0, the
    ''' last because 3.7 is rounded to 4. A caption of "0" also gives 0, so the result cannot tell
    ''' zero from non-numeric text.
    ''' </summary>
    Private Function NumericCaption(ByRef Cap As String) As Integer
        ' An overflow skips the assignment, leaving Value at 0, so the result is 0.
        On Error Resume Next
        Dim str_Renamed As String
        Dim Value As Integer

        Value = Val(Cap)
        str_Renamed = Trim(CStr(Value))

        If str_Renamed = Trim(Cap) Then NumericCaption = Value Else NumericCaption = 0

    End Function

End Module
