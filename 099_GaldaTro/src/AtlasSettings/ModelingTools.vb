' Keeps five modeling-tool preferences in per-user registry values and moves them as one snapshot
' object. ModelingTools exposes each preference as a property whose getter and setter go straight
' to oDMVBLib.iProduct under HKEY_CURRENT_USER, so no value is held in memory between calls.
' LoadUserSettings reads all five properties into a new ModelingToolsUserSettingsModel, and
' UpdateUserSettings writes a snapshot's values back through the same setters. Four values sit
' under the "ModelingToolPack" section, while the auto-expand flag is stored under "Spreadsheet
' Tools" with the key "AutoExpandCols". Registry errors are logged rather than raised.
Imports EvtaTra.Utilities

Namespace AtlasSettings

    ''' <summary>
    ''' Snapshot of the five settings; outside code cannot set single values, and a whole snapshot
    ''' can only be replaced at once through CopyFrom.
    ''' </summary>
    Public Class ModelingToolsUserSettingsModel

        ''' <summary>
        ''' Arguments come in the same order that LoadUserSettings passes them: historical,
        ''' projected, sum bar, group rows, auto-expand.
        ''' </summary>
        Sub New(ByVal historicalValue As Integer, ByVal projectedValue As Integer, ByVal sumBarValue As Boolean, ByVal groupRowsValue As Boolean, ByVal autoExpandCols As Boolean)
            _Historical = historicalValue
            _Projected = projectedValue
            _SumBar = sumBarValue
            _GroupRows = groupRowsValue
            _AutoExpandCols = autoExpandCols
        End Sub

        Public ReadOnly Property Historical() As Integer
            Get
                Return _Historical
            End Get
        End Property

        Public ReadOnly Property Projected() As Integer
            Get
                Return _Projected
            End Get
        End Property

        Public ReadOnly Property SumBar() As Boolean
            Get
                Return _SumBar
            End Get
        End Property

        Public ReadOnly Property GroupRows() As Boolean
            Get
                Return _GroupRows
            End Get
        End Property

        Public ReadOnly Property AutoExpandCols() As Boolean
            Get
                Return _AutoExpandCols
            End Get
        End Property

        ''' <summary>
        ''' Overwrites all five fields in place, so anything holding this instance sees the new
        ''' values; otherModel must not be Nothing, or the first read throws.
        ''' </summary>
        Public Sub CopyFrom(ByVal otherModel As ModelingToolsUserSettingsModel)
            _Historical = otherModel.Historical
            _Projected = otherModel.Projected
            _SumBar = otherModel.SumBar
            _GroupRows = otherModel.GroupRows
            _AutoExpandCols = otherModel.AutoExpandCols
        End Sub

        Dim _Historical As Integer
        Dim _Projected As Integer
        Dim _SumBar As Boolean
        Dim _GroupRows As Boolean
        Dim _AutoExpandCols As Boolean
    End Class

    ''' <summary>
    ''' Every property read or write goes to the registry on each access; only
    ''' ModelingToolsUserSettings holds a value in memory.
    ''' </summary>
    Public Class ModelingTools

        ''' <summary>
        ''' Stays Nothing until LoadUserSettings runs, and it is not refreshed when the
        ''' registry-backed properties change afterwards.
        ''' </summary>
        Public Property ModelingToolsUserSettings As ModelingToolsUserSettingsModel

        ''' <summary>
        ''' Makes five separate registry reads and replaces the reference, so snapshots that were
        ''' handed out earlier keep their old values.
        ''' </summary>
        Public Sub LoadUserSettings()
            ModelingToolsUserSettings = New ModelingToolsUserSettingsModel(HistoricalPeriods, ProjectedPeriods, UseSumBar, GroupSumRows, AutoExpandColumns)
        End Sub

        ''' <summary>
        ''' Each value is written on its own, so a failed write is logged and the remaining values
        ''' are still written; the argument must not be Nothing.
        ''' </summary>
        Public Sub UpdateUserSettings(ByVal modelingToolsUserSetting As ModelingToolsUserSettingsModel)
            HistoricalPeriods = modelingToolsUserSetting.Historical
            ProjectedPeriods = modelingToolsUserSetting.Projected
            UseSumBar = modelingToolsUserSetting.SumBar
            GroupSumRows = modelingToolsUserSetting.GroupRows
            AutoExpandColumns = modelingToolsUserSetting.AutoExpandCols
        End Sub

        Public Property HistoricalPeriods() As Integer
            Get
                Const cKey As String = "HistoricalPeriods"
                Dim vResult As Object
                Try
                    ' vResult is used only when the lookup reports that the key exists.
                    If Not oDMVBLib.iProduct.DMProductRegKeyValueExists(cKey, vResult, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER) Then
                        ' Assigning the property runs the setter, which stores the default of 3 so
                        ' later reads find the key.
                        HistoricalPeriods = 3
                    Else
                        ' A stored value that cannot convert to Integer throws here, and the Catch
                        ' below handles it.
                        Return CType(vResult, Integer)
                    End If
                Catch excep As Exception
                    ' The exception is swallowed after logging, so the getter ends without a
                    ' Return and yields the Integer default of 0.
                    Logger.LogError(excep.Message)
                End Try
            End Get
            Set(ByVal value As Integer)
                Try
                    oDMVBLib.iProduct.DMProductSetRegKeyValue("HistoricalPeriods", value, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER)
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Set
        End Property

        Public Property ProjectedPeriods() As Integer
            Get
                Const cKey As String = "ProjectedPeriods"
                Dim vResult As Object
                Try
                    If Not oDMVBLib.iProduct.DMProductRegKeyValueExists(cKey, vResult, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER) Then
                        ' Missing key: the setter stores the default of 5.
                        ProjectedPeriods = 5
                    Else
                        Return CType(vResult, Integer)
                    End If
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Get
            Set(ByVal value As Integer)
                Try
                    oDMVBLib.iProduct.DMProductSetRegKeyValue("ProjectedPeriods", value, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER)
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Set
        End Property

        Public Property UseSumBar() As Boolean
            Get
                Const cKey As String = "UseSumBar"
                Dim vResult As Object
                Try
                    If Not oDMVBLib.iProduct.DMProductRegKeyValueExists(cKey, vResult, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER) Then
                        ' Missing key: the setter stores True as the default.
                        UseSumBar = True
                    Else
                        ' ConvertToBool reads the stored object as a Boolean instead of using a
                        ' direct cast.
                        Return oDMVBLib.iString.ConvertToBool(vResult)
                    End If
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Try
                    oDMVBLib.iProduct.DMProductSetRegKeyValue("UseSumBar", value, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER)
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Set
        End Property

        Public Property GroupSumRows() As Boolean
            Get
                Const cKey As String = "GroupSumRows"
                Dim vResult As Object
                Try
                    If Not oDMVBLib.iProduct.DMProductRegKeyValueExists(cKey, vResult, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER) Then
                        ' Missing key: the setter stores True as the default.
                        GroupSumRows = True
                    Else
                        Return oDMVBLib.iString.ConvertToBool(vResult)
                    End If
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Try
                    oDMVBLib.iProduct.DMProductSetRegKeyValue("GroupSumRows", value, False, "ModelingToolPack", oDMVBLib.iConst.HKEY_CURRENT_USER)
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Set
        End Property

        Public Property AutoExpandColumns() As Boolean
            Get
                Const cKey As String = "AutoExpandCols"
                Dim vResult As Object
                Try
                    If Not oDMVBLib.iProduct.DMProductRegKeyValueExists(cKey, vResult, False, "Spreadsheet Tools", oDMVBLib.iConst.HKEY_CURRENT_USER) Then
                        AutoExpandColumns = True
                    Else
                        Return oDMVBLib.iString.ConvertToBool(vResult)
                    End If
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Get
            Set(ByVal value As Boolean)
                Try
                    ' Writes use the same key and section as the getter, so a round trip reads
                    ' back the same value.
                    oDMVBLib.iProduct.DMProductSetRegKeyValue("AutoExpandCols", value, False, "Spreadsheet Tools", oDMVBLib.iConst.HKEY_CURRENT_USER)
                Catch excep As Exception
                    Logger.LogError(excep.Message)
                End Try
            End Set
        End Property

    End Class
End Namespace
