' Declares the public iSettings class, which has no members.
Imports BelreVo.Interop.Atlas
Imports BelreVo.Interop.AtlasSettings
Imports DMUtilitiesBit.Interfaces

Public Class iSettings
End Class
