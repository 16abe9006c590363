Imports System.Runtime.Serialization

Namespace HyDrawDataTestService

    ''' <summary>A drawing file of an online library, as the library operations return it.</summary>
    <DataContract(Name:="VisioFilesData", [Namespace]:="http://schemas.datacontract.org/2004/07/")>
    Public Class VisioFilesData
    End Class

    ''' <summary>The service's copy of HyDrawCAD2020_Utility.Settings.EnumUnitType.</summary>
    <DataContract(Name:="Settings.EnumUnitType", [Namespace]:="http://schemas.datacontract.org/2004/07/")>
    Public Enum SettingsEnumUnitType
        <EnumMember()> Metric = 0
        <EnumMember()> Imperial = 1
    End Enum
End Namespace
