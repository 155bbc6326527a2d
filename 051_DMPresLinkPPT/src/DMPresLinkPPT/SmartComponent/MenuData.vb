' Maps three display groups to menu entries that identify smart component tags, and returns the
' groups with at least one entry whose tag is on a given PowerPoint shape.
Imports BelreVo.Utilities.Office.SmartComponent
Imports BelreVo.Utilities.Office.PowerPoint
Imports DMPresLinkPPT.SmartComponent.Interfaces

Namespace DMPresLinkPPT.SmartComponent
    Partial Public Class MenuData
        Implements IMenuData

        ''' <summary>
        ''' Each group name serves both as a dictionary key and as the group argument of the
        ''' MenuInfo entries in that group.
        ''' </summary>
        Private Shared Text As String = "Text-based"
        Private Shared Table As String = "Tables"
        Private Shared Chart As String = "Charts"

        ''' <summary>
        ''' Shared by all instances; GetSmartComponentGroup reads it but never alters it.
        ''' </summary>
        Friend Shared _defaultComponentInfo As New Dictionary(Of String, List(Of MenuInfo)) From {
            {
                Text,
                New List(Of MenuInfo)() From {
                    New MenuInfo("&Business Description", "FDS_BUSINESS_DESC", Text),
                    New MenuInfo("&Earnings Summary", "FDS_EARNINGS_SUMMARY", Text)
                }
            },
            {
                Table,
                New List(Of MenuInfo)() From {
                     New MenuInfo("Board Of &Directors", "FDS_BOARD", Table),
                     New MenuInfo("&Key Stats", "FDS_KEY_STATS", Table),
                     New MenuInfo("&Management", "FDS_MANAGEMENT", Table),
                     New MenuInfo("Summary &Financials", "FDS_SUMMARY_FINANCIALS", Table)
                }
            },
            {
                Chart,
                New List(Of MenuInfo)() From {
                    New MenuInfo("&Ownership Summary", "FDS_OWNERSHIP_PIE", Chart),
                    New MenuInfo("Revenue By &Geography", "FDS_REV_GEO_PIE", Chart),
                    New MenuInfo("Revenue By &Segment", "FDS_REV_SEG_PIE", Chart),
                    New MenuInfo("Share &Price Performance", "FDS_SHAREPRICE_VOLUME", Chart)
                }
            }
        }

        ''' <summary>
        ''' Returns the default groups that hold one of the shape's smart component tags, or
        ''' Nothing when the shape carries none.
        ''' </summary>
        Public Function GetSmartComponentGroup(shape As Microsoft.Office.Interop.PowerPoint.Shape) As IDictionary(Of String, List(Of MenuInfo)) Implements IMenuData.GetSmartComponentGroup
            ' A matching group is returned whole; for example, a shape tagged only with
            ' FDS_KEY_STATS yields the Tables group with all four entries. The new dictionary
            ' holds the same list instances as the shared defaults.
            Dim groups = _defaultComponentInfo.Where(Function(g) g.Value.Any(Function(m) shape.HasTag(m.TagName))).ToDictionary(Function(g) g.Key, Function(g) g.Value)
            ' Callers get Nothing rather than an empty dictionary when no tag matches.
            Return If(groups.Count > 0, groups, Nothing)
        End Function

    End Class

End Namespace
