' Enums for setting value kinds and sync targets; TargetType bits combine, e.g. Windows Or Plugin
' = 9.
Imports System.Xml.Serialization
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports DevExpress.Data.Filtering

Public Enum SettingType
    [String] = 0
    [Integer] = 1
End Enum

Public Enum TargetType As Integer
    None = 0
    Windows = 1
    iSeries = 2
    RealVision = 4
    Plugin = 8
End Enum
