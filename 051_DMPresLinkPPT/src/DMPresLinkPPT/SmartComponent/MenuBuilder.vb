' Builds the XML for two ribbon dynamic menus from the current PowerPoint selection and stores
' each result as a settings string. For the smart component menu, the selection is first turned
' into smart component shapes. The groups for the first of those shapes then become separators,
' each followed by one button per entry. A fixed Learn More footer is always appended. The slide
' assistant menu is a fixed set of buttons whose visible and enabled attributes come from feature
' checks and from the selection. Both methods log failures and skip the setting write.
Imports System.Linq
Imports System.Text
Imports DMPresLinkPPT.SmartComponent.Interfaces
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Atlas
Imports DMCoiCom
Imports BelreVo.Utilities.Office.SmartComponent
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT.SmartComponent
    Class MenuBuilder
        Private _data As IMenuData
        Private _process As IShapesProcessor
        Private _getSelected As ISelectedShapes
        Private _settingsMgr As ISettingsMgr
        Private _atlasProductValidity As IAtlasProductValidity

        ''' <summary>
        ''' Fixed footer for the smart component menu: a separator and a Learn More button with two
        ''' actions. The "&amp;amp;" is the XML escape for a literal ampersand in the label.
        ''' </summary>
        Private Shared ReadOnly _learnMoreMenu As String =
            "<menuSeparator id=""separator""/>
             <button label=""&amp;Learn More"" image=""292"" enabled=""true""  screentip=""Click to learn more"">
              <Actions>
                 <Action ActionID=""OfficeLink.OASmartSlide"" />
                 <Action ActionID=""OfficeLink.WebOASmartSlide"" />
              </Actions>
            </button>"


        ''' <summary>
        ''' The builder the ribbon's menus use: the default groups, the host's selection and the
        ''' session's settings.
        ''' </summary>
        Public Sub New()
            ' Default wiring: the host's shape tagger feeds SmartComponentData, which feeds the
            ' shape processor, and the settings manager comes from mDOM.
            Me.New(New MenuData(), New ShapesProcessor(New SmartComponentData(New BelreVo.Utilities.Office.OiRemote.PowerPoint.ShapeTagger(mDOM.HostApp))),
                   New SelectedShapes(), New AtlasProductValidityWrapper(), mDOM.SettingsMgr)
        End Sub

        ''' <summary>
        ''' Takes every collaborator from the caller, so each can be replaced independently of the
        ''' host.
        ''' </summary>
        Public Sub New(data As IMenuData, process As IShapesProcessor, getSelected As ISelectedShapes, iAtlasValidity As IAtlasProductValidity, settingsMgr As ISettingsMgr)
            _data = data
            _process = process
            _getSelected = getSelected
            _atlasProductValidity = iAtlasValidity
            _settingsMgr = settingsMgr
        End Sub

        ''' <summary>
        ''' Example: if nothing is selected, GetSelectedShapes returns Nothing and the conversion
        ''' returns an empty array, so the stored XML is the Learn More footer alone.
        ''' </summary>
        Public Sub UpdateSmartComponentDynamicMenu()
            Try
                Dim shapes As PowerPoint.Shape() = _getSelected.GetSelectedShapes()
                Dim menuBuilder As New StringBuilder
                ' Title shapes are swapped for the smart component that refers to them, so a
                ' selected title still yields a menu.
                shapes = _process.ConvertTitleShapesToSmartComponentShapes(shapes)
                If shapes.Length > 0 Then
                    ' Groups are looked up for the first converted shape only. A Nothing result
                    ' leaves just the footer.
                    Dim menus = _data.GetSmartComponentGroup(shapes(0))
                    If menus IsNot Nothing Then
                        ' Group names are emitted in descending order, so the keys "Charts" and
                        ' "Tables" produce Tables first, then Charts.
                        For Each GroupName As String In menus.Keys.OrderByDescending(Function(p) p)
                            menuBuilder.AppendFormat("<menuSeparator id=""{0}"" title=""{1}"" />", GroupName, GroupName)
                            For Each menu As MenuInfo In menus(GroupName)
                                ' The value is true when any converted shape already carries this
                                ' entry's tag. It is written into the button's enabled attribute.
                                Dim checked As Boolean = _process.HasTag(shapes, menu.TagName)
                                ' {0} is the title, used in both the label and the screentip. {1}
                                ' is the lowercased Boolean. {2} is the entry's escaped JSON,
                                ' which ReplaceSmartComponent later parses back from the button's
                                ' tag.
                                menuBuilder.AppendFormat("<button label=""{0}"" enabled=""{1}"" tag=""{2}"" screentip=""Smart Component {0}"">
                                                  <Actions>
                                                     <Action ActionID=""RalroMexPowerPoint.ReplaceSmartComponent"" />
                                                  </Actions>
                                                  </button>", menu.Title, checked.ToString().ToLowerInvariant(), menu.EncodeToEscapedJson())
                            Next
                        Next
                    End If
                End If
                ' The footer is appended in every successful path, including when no groups were
                ' found.
                AddLearnMoreMenu(menuBuilder)
                ' The whole menu string is written under one fixed key, replacing whatever that
                ' key held before.
                _settingsMgr.SetSetting("RalroMex.UpdateSmartComponentPowerPointDynamicMenu", menuBuilder.ToString())
            Catch ex As Exception
                ' Only logged: the setting is not written, so the value stored by an earlier call
                ' stays in place.
                Logger.LogError("Error updating smart component dynamic menu", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Exposes the same footer XML to other code in the assembly.
        ''' </summary>
        Friend Shared ReadOnly Property LearnMoreMenu As String
            Get
                Return _learnMoreMenu
            End Get
        End Property

        Private Sub AddLearnMoreMenu(xml As StringBuilder)
            xml.Append(_learnMoreMenu)
        End Sub

        ''' <summary>
        ''' Unlike the smart component menu, this XML does not depend on the shapes' groups. Only
        ''' its attribute values change between calls.
        ''' </summary>
        Public Sub UpdateSlideAssistantDynamicMenu()
            Try
                ' A new GUID is made on every call, so the Smart Component button's id differs
                ' each time the menu is rebuilt.
                Dim rootGuid As String = Guid.NewGuid().ToString()
                Dim shapes As PowerPoint.Shape() = _getSelected.GetSelectedShapes()
                Dim menuBuilder As New StringBuilder
                ' This is "true" only when exactly one shape is selected and that shape is a smart
                ' component content shape. It is used as the Smart Component button's enabled
                ' value.
                Dim disabled As String = GetBoolString(_process.IsSingleShapeWithSmartComponentTag(shapes))
                ' The three feature checks control visibility only: {3} for Smart Component, {0}
                ' for Strip Profiles and {1} for Standard Slides.
                Dim visible As String = GetBoolString(_atlasProductValidity.IsAtlasFeatureActive("SlideAssistantContentSelector"))
                Dim stripProfileEnabled As String = GetBoolString(_atlasProductValidity.IsAtlasFeatureActive("SlideAssistantStripProfiles"))
                Dim standardSlidesEnabled As String = GetBoolString(_atlasProductValidity.IsAtlasFeatureActive("SlideAssistantStandardSlides"))

                menuBuilder.AppendLine(String.Format("
                    <button label=""Create &amp;Company Profile"" screentip=""Create company profile slide"" keytip=""C"" >
                        <Actions>
                            <Action ActionID=""OiRemote.CompanyProfileCompanySelector"" />
                        </Actions>
                    </button>
                    <button label=""Create Strip &amp;Profiles"" visible=""{0}"" screentip=""Create strip profiles slides"" keytip=""P"" >
                        <Actions>
                            <Action ActionID=""OiRemote.StripProfilesCompanySelector"" />
                        </Actions>
                    </button>
                    <button label=""Create &amp;Standard Slides"" visible=""{1}"" screentip=""Create formatted content such as company performance, ownerships and people slides"" keytip=""S"" >
                        <Actions>
                            <Action ActionID=""OiRemote.SlideAssistantStandardSlidesSelector"" />
                        </Actions>
                    </button>                    
                    <button label=""Smar&amp;t Component"" enabled=""{2}"" visible=""{3}"" id=""{4}"" screentip=""Change content in selected smart component"" keytip=""t"" >
                        <Actions>
                            <Action ActionID=""OiRemote.SlideAssistantContentSelector"" />
                        </Actions>
                    </button>
                    <button label=""&amp;Learn More"" image=""292"" screentip=""Click to learn more."" >
                        <Actions>
                            <Action ActionID=""OfficeLink.WebOASmartSlide"" />
                        </Actions>
                    </button>", stripProfileEnabled, standardSlidesEnabled, disabled, visible, rootGuid))

                ' Written under its own key, separate from the smart component menu.
                _settingsMgr.SetSetting("RalroMex.UpdateSlideAssistantPowerPointDynamicMenu", menuBuilder.ToString())
            Catch ex As Exception
                Logger.LogError("Error updating slide assistant dynamic menu", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Boolean.ToString gives "True" or "False". Lowercasing turns these into the "true" and
        ''' "false" forms written into the XML attributes.
        ''' </summary>
        Private Shared Function GetBoolString(condition As Boolean) As String
            Return condition.ToString().ToLower()
        End Function
    End Class
End Namespace
