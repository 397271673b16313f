' Stand-in for the UKPDS Risk Engine COM class (RISKENGINELib.Risk): the inputs modUKPDS.AllRisk sets
' and CardiacRisk, computed from the published UKPDS 56 coronary heart disease equation
' (Stevens et al., Clin Sci 2001;101:671-679):
'   q    = 0.0112 * 1.059^(age at diagnosis - 55) * 0.525^female * 0.390^afro-caribbean
'          * 1.350^smoker * 1.183^(HbA1c% - 6.72) * 1.088^((SBP - 135.7)/10) * 3.845^(ln(TC/HDL) - 1.59)
'   risk = 1 - exp(-q * 1.078^D * (1 - 1.078^t) / (1 - 1.078))
' D = years since diagnosis, t = years ahead. EthnicGroup 2 (african) is the Afro-Caribbean term,
' SmokingStatus 2 (daily smoker) the smoker term. Atrial fibrillation and the three precisions are
' kept but take no part in this equation. The result is a fraction (0.148 = 14.8 %).

Public Class Risk

    Public Property AgeDiagDiabetes As Short
    Public Property DurationDiagnosedDiabetes As Short
    Public Property Time As Short
    Public Property EthnicGroup As Short
    Public Property SmokingStatus As Short
    Public Property BloodPressure As Short
    Public Property HbA1c_Precision As Short
    Public Property BloodPressure_Precision As Short
    Public Property LipidRatio_Precision As Short
    Public Property Female As Boolean
    Public Property AtrialFibrillation As Boolean
    Public Property HbA1c As Double
    Public Property LipidRatio As Double

    Public ReadOnly Property CardiacRisk As Double
        Get
            If LipidRatio <= 0 Then Throw New ArgumentOutOfRangeException("LipidRatio")
            Dim q As Double = 0.0112 * 1.059 ^ (AgeDiagDiabetes - 55) * 1.183 ^ (HbA1c - 6.72) *
                1.088 ^ ((BloodPressure - 135.7) / 10) * 3.845 ^ (Math.Log(LipidRatio) - 1.59)
            If Female Then q *= 0.525
            If EthnicGroup = 2 Then q *= 0.39
            If SmokingStatus = 2 Then q *= 1.35
            Const d As Double = 1.078
            Return 1 - Math.Exp(-q * d ^ DurationDiagnosedDiabetes * (1 - d ^ Time) / (1 - d))
        End Get
    End Property

End Class
