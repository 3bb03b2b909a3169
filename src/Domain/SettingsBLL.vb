Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDTO
            Return New HospitalSettingsDTO With {.CentralStore = Scalar("SELECT HOC_CENTRALSTORE FROM HOSPITAL_SETTINGS") = "Y"}
        End Function

        ' The financial year, April to March, that holds the date: "2026-27".
        Public Function GetFinancialYear(ByVal day As Date) As String
            ' January to March belong to the year that started the April before: 15 March 2027
            ' gives 2026, and 15 April 2027 gives 2027.
            Dim first As Integer = If(day.Month >= 4, day.Year, day.Year - 1)
            ' Only the last two digits of the second year are kept: 2099 gives "2099-00".
            Return first.ToString() + "-" + ((first + 1) Mod 100).ToString("00")
        End Function

    End Class

End Namespace
