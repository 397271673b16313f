Module modUKPDS
    ''' <summary>
    ''' One engine instance is shared by all calls, so each call sets every input before reading
    ''' CardiacRisk.
    ''' </summary>
    Dim Risk As New RISKENGINELib.Risk

    Public Function AllRisk(ByVal Age As Short, ByVal Duration As Short, ByVal Gender As String, ByVal AtrialFibrillation As Boolean, _
     ByVal Ethnic As Short, ByVal Smoking As Short, ByVal SysBP As Short, ByVal HbA1c As Double, ByVal LipidRatio As Double, _
     ByVal Time As Short, ByVal hprec As Short, ByVal bprec As Short, ByVal lprec As Short) As Double

        With Risk
            .AgeDiagDiabetes = Age
            ' Female only for "F" after trimming, in either case. Anything else counts as male.
            .Female = (UCase(Trim(Gender)) = "F")
            .EthnicGroup = Ethnic
            .SmokingStatus = Smoking
            .BloodPressure = SysBP
            .HbA1c = HbA1c
            .LipidRatio = LipidRatio
            .Time = Time
            .AtrialFibrillation = AtrialFibrillation
            .DurationDiagnosedDiabetes = Duration
            .HbA1c_Precision = hprec
            .BloodPressure_Precision = bprec
            .LipidRatio_Precision = lprec
        End With
        Return Risk.CardiacRisk
    End Function


    ''' <summary>
    ''' Risk % = 100 × (1 − exp(−q·1.078^D·(1 − 1.078^t)/(1 − 1.078))), where D is years with
    ''' diabetes capped at 20. For example, diagnosis at 55, male, non-smoker, HbA1c 6.72, SBP
    ''' 135.7, ratio whose natural log is 1.59, D 0 and t 10 give q 0.0112 and about 14.8 %.
    ''' </summary>
    Public Function UKPDS_CHD(ByVal AAge As Short, ByVal AFemale As Short, ByVal ASmokingStatus As Short, _
     ByVal ASBP As Short, ByVal AHBA1C As Double, ByVal ALipidRatio As Double, ByVal AYearsWithDM As Short, _
     ByVal t As Short, ByVal AEthnicity As Short) As Double
        '' This function is used to calculate the UKPDS 9 CHD risk equation.
        '' The equation for people aged 55 - 65 with no history of cardiovascular disease
        ''
        '' AAge - Patient's current age (50 - 55 years)
        '' AFemale - Patient's gender (female = 1. female = 0)
        '' ASmokingStatus - Patient smoking status (No = 0. Ex = 1. Yes = 2)
        '' ASBP - Patient systolic blood pressure (mmHg) (115 - 135)
        '' AHBA1C - Patient HbA1c (%) (6 - 7.5)
        '' ALipidRatio - Patients total cholesterol to HDL cholesterol ratio (total chol : HDL ratio) (3 - 7)
        '' AYearsWithDM - Patient years with diabetes (0 - 2)
        '' t - Years of risk calculation (ms_dem20013)
        '' AEthnicity - Patient ethinicity (1 = not South Asian. 2 = South Asian)
        '' Returns: CHD risk over x years (%)
        AEthnicity = 1
        Dim tmpdbl4 As Double, tmpshort3 As Short, t1 As Short, t2 As Short, dbl1 As Double
        UKPDS_CHD = 0
        ' Zero years ahead returns 0, and so does a negative lipid ratio.
        If t = 0 Then Exit Function
        If AYearsWithDM > 20 Then AYearsWithDM = 20 ' Up to 20 years with DM

        '' Calculate constant components of equation
        If AEthnicity = 2 Then t1 = 1 Else t1 = 0
        ' Only current smokers (2) raise the risk; ex-smokers count as non-smokers.
        If ASmokingStatus = 2 Then t2 = 1 Else t2 = 0
        If ALipidRatio < 0 Then Exit Function
        ' Age at diagnosis is current age minus years with diabetes.
        tmpshort3 = CShort(AAge - AYearsWithDM)
        dbl1 = (0.0112) * ((1.059) ^ (tmpshort3 - 55)) * ((0.525) ^ AFemale) * ((0.39) ^ (t1)) * ((1.35) ^ (t2)) * ((1.183) ^ (AHBA1C - 6.72)) * ((1.088) ^ ((ASBP - 135.7) / 10)) * ((3.845) ^ (Math.Log(ALipidRatio) - 1.59))
        ' This is 1 − 1.078, the denominator of the geometric sum over t years.
        tmpdbl4 = -(1.078 - 1)
        '' Calculate variable components of equation
        UKPDS_CHD = 1 - Math.Exp(-dbl1 * ((1.078) ^ AYearsWithDM) * (1 - ((1.078) ^ t)) / tmpdbl4)
        UKPDS_CHD = 100 * UKPDS_CHD
    End Function

    ''' <summary>
    ''' Same form, with 1.145 in place of 1.078 and q built from 0.00186. Smoking status 0, 1 or 2
    ''' is used directly as an exponent, so ex-smokers count once. For example, diagnosis at 55,
    ''' male, non-smoker, no AF, SBP 135.5, ratio 5.11, D 0 and t 10 give about 3.6 %.
    ''' </summary>
    Public Function UKPDS_NonCHD(ByVal AAge As Short, ByVal AFemale As Short, ByVal ASmokingStatus As Short, _
     ByVal AAF As Short, ByVal ASBP As Short, ByVal ALipidRatio As Double, ByVal AYearsWithDM As Short, _
     ByVal t As Short) As Double
        '' This function is used to calculate the UKPDS 9 non-CHD risk equation.
        '' The equation for HbA1C = 7, ALipidRatio = 5.11, AAF = 1 - People aged 55 - 65
        ''
        '' AAge - Patient's current age (50 - 55 years)
        '' AFemale - Patient's gender (female = 1. female = 0)
        '' ASmokingStatus - Patient smoking status (No = 0. Ex =1. Yes = 2)
        '' AAF - Patient atrial fibrillation (Present = 1. Not present = 0)
        '' ASBP - Patient systolic blood pressure (mmHg) (115 - 135)
        '' ALipidRatio - Patients total cholesterol to HDL cholesterol ratio (total chol : HDL ratio) (3 - 7)
        '' AYearsWithDM - Patient years with diabetes (0 - 2)
        '' t - Years of risk calculation (ms_dem20013)
        '' Returns: Non-CHD risk over x years (%)

        Dim tmpdbl2 As Double, tmpdbl4 As Double, tmpint3 As Integer

        UKPDS_NonCHD = 0
        If t = 0 Then Exit Function
        If AYearsWithDM > 20 Then AYearsWithDM = 20 ' Up to 20 years with DM

        '' Calculate constant components of equation
        Dim t1, t2 As Integer
        t1 = 1
        t2 = ASmokingStatus
        tmpint3 = AAge - AYearsWithDM
        tmpdbl2 = (0.00186) * ((1.092) ^ (tmpint3 - 55)) * ((0.7) ^ AFemale) * ((1.547) ^ (t2)) * ((8.554) ^ (AAF)) * ((1.122) ^ ((ASBP - 135.5) / 10)) * ((1.138) ^ (ALipidRatio - 5.11))
        tmpdbl4 = -(1.145 - 1)
        '' Calculate variable components of equation
        UKPDS_NonCHD = 1 - Math.Exp(-tmpdbl2 * ((1.145) ^ AYearsWithDM) * (1 - ((1.145) ^ t)) / tmpdbl4)
        UKPDS_NonCHD = 100 * UKPDS_NonCHD
    End Function
End Module
