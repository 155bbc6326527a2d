/*
 * Builds a fixed table of feature definitions once, at construction, and serves them by id or as
 * the sidebar features valid for the current Office host. Each entry pairs a service description,
 * which the browser view model turns into settings, with either dialog or sidebar options. The UI
 * options decide whether FeatureInvoker opens a window or posts a sidebar event. Sidebar queries
 * pass the whole table to a filter that checks host support and any product-validity key. Two
 * tester entries join the table only when a registry flag is on at construction.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.Features.Interfaces;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.Features.Wrappers;
using BelreVo.OiRemote.Features.Enums;
using BelreVo.OiRemote.Features.Options;

namespace BelreVo.OiRemote.Features.Services
{
    public class FeatureDefinitionStore : IFeatureDefinitionStore
    {
        /// <summary>
        /// Decides which definitions appear as sidebars for a host.
        /// </summary>
        private readonly IOiRemoteSidebarFeatureDefinitionFilter _sidebarFeatureDefinitionFilter;
        /// <summary>
        /// Used only while InitializeFeatures runs, to read the tester flag.
        /// </summary>
        private readonly IRegKeySettingsHelper _regKeySettingsHelper;
        /// <summary>
        /// Supplies the current host app type. It is read on every sidebar query, not cached.
        /// </summary>
        private readonly IOfficeApplicationGlobals _officeApplicationGlobals;
        /// <summary>
        /// Keyed by feature id, and each key matches its definition's Id. The table is filled once
        /// and never changed, so registry changes made after construction are not seen.
        /// </summary>
        private readonly IReadOnlyDictionary<string, FeatureDefinition> _features;

        /// <summary>
        /// Public entry point that builds the default filter and registry reader. The internal
        /// overload lets callers supply both.
        /// </summary>
        public FeatureDefinitionStore(IOfficeApplicationGlobals officeApplicationGlobals)
            : this(new OiRemoteSidebarFeatureDefinitionFilter(new AtlasProductValidityWrapper()), new RegKeySettingsHelper(), officeApplicationGlobals)
        {
        }

        /// <summary>
        /// Takes the filter and registry reader from the caller, so the table and sidebar results
        /// can be produced without the default product-validity wrapper or the real registry.
        /// </summary>
        internal FeatureDefinitionStore(
            IOiRemoteSidebarFeatureDefinitionFilter sidebarFeatureDefinitionFilter,
            IRegKeySettingsHelper regKeySettingsHelper,
            IOfficeApplicationGlobals officeApplicationGlobals)
        {
            _sidebarFeatureDefinitionFilter = sidebarFeatureDefinitionFilter;
            _regKeySettingsHelper = regKeySettingsHelper;
            // InitializeFeatures reads _regKeySettingsHelper, so that field must be assigned
            // first. _officeApplicationGlobals is not used while building the table and is set
            // afterwards.
            _features = InitializeFeatures();
            _officeApplicationGlobals = officeApplicationGlobals;
        }

        /// <summary>
        /// Completes synchronously. An unknown id throws KeyNotFoundException and a null id throws
        /// ArgumentNullException. Lookup is case-sensitive, so "slidecheck" does not find
        /// "SlideCheck".
        /// </summary>
        public Task<FeatureDefinition> GetFeatureByIdAsync(string id)
        {
            return Task.FromResult(_features[id]);
        }

        /// <summary>
        /// Returns only definitions whose UI is SidebarOptions and that pass the host and key
        /// checks, so dialog entries are never included. For example, MercuryChat is checked
        /// against its per-app key for the current host. SlideCheck sets no per-app key, so it is
        /// checked against "SlideCheckDev".
        /// </summary>
        public IEnumerable<FeatureDefinition> GetValidSidebarFeatureDefinitions()
        {
            // The host app type must be known first, because both the support check and the
            // per-app key lookup depend on it.
            if (!_officeApplicationGlobals.HostContextAppType.HasValue)
                throw new InvalidOperationException("Cannot get valid sidebar feature definitions without a valid app type.");

            // The filter returns a lazy query, so host support and product-validity checks run
            // each time the result is enumerated, not here.
            return _sidebarFeatureDefinitionFilter.FilterValidSidebarFeatureDefinitions(
                _features.Values,
                _officeApplicationGlobals.HostContextAppType.Value);
        }

        /// <summary>
        /// Dictionary initializer entries go through Add, so a repeated key throws
        /// ArgumentException and the store cannot be built. SlideCheck, ClientAssist and ModelCheck
        /// set SupportedApps with a nested initializer without new. That fills the instance
        /// SidebarOptions already holds, so SidebarOptions must create SupportedApps itself or
        /// construction throws NullReferenceException.
        /// </summary>
        private IReadOnlyDictionary<string, FeatureDefinition> InitializeFeatures()
        {
            // InsertTombstones is the only modeless dialog. It prefers percent sizing at 55
            // percent high and 57 percent wide, while HeightPx 600 and WidthPx 1100 are also set.
            // The CompanyProfile, StripProfiles and SlideAssistantContent selectors are modal at
            // 510 by 940 pixels on smart-slide-web-my and list the same seven required primitives.
            // SlideAssistantStandardSlidesSelector uses the same size with an empty list.
            // SlideCheck and ModelCheck share slide-check-web-my with no path. MercuryChat,
            // ClientAssist, LogoIntern and Finster are sidebars on oi-remote-iframe-my with
            // distinct paths.
            var features = new Dictionary<string, FeatureDefinition>
            {
                {"InsertTombstones", new FeatureDefinition
                {
                    Id = "InsertTombstones",
                    Service = new LimaServiceType
                    {
                        ServiceName = "tombstone-generator-my",
                    },
                    UI = new DialogOptions
                    {
                        Title = "Tombstone Generator",
                        HeightPx = 600,
                        WidthPx = 1100,
                        HeightPercent = 55,
                        WidthPercent = 57,
                        PreferredSizeUnit = FeaturePreferredSizeUnit.Percent,
                        SupportedModes = new[] { Modality.Modeless },
                        PreferredMode = Modality.Modeless
                    },
                    RequiredPrimitives = new List<string>
                    {
                        "presentation.insertPitchbookPowerPointSlidesFromBase64",
                        "dialog.closeDialog"
                    }
                }},
                {"MercuryChat", new FeatureDefinition
                {
                    Id = "MercuryChat",
                    Service = new LimaServiceType
                    {
                        ServiceName = "oi-remote-iframe-my",
                        ServicePath = "/mercury-chat",
                    },
                    UI = new SidebarOptions
                    {
                        Title = "BelreVo Mercury",
                        SupportedApps = new SidebarSupportedApps
                        {
                            Spreadsheet = new SidebarSupportedAppsOptions
                            {
                                ApvKey = "MercuryOfficeSidebar",
                            },
                            Presentation = new SidebarSupportedAppsOptions
                            {
                                ApvKey = "MercuryPowerPointSidebar",
                            },
                            Document = new SidebarSupportedAppsOptions
                            {
                                ApvKey = "MercuryWordSidebar",
                            },
                        },
                    }
                }},
                {"CompanyProfileCompanySelector", new FeatureDefinition
                {
                    Id = "CompanyProfileCompanySelector",
                    Service = new LimaServiceType
                    {
                        ServiceName = "smart-slide-web-my",
                        ServicePath = "/companySelector",
                    },
                    UI = new DialogOptions
                    {
                        Title = "Select a Company",
                        HeightPx = 510,
                        WidthPx = 940,
                        PreferredSizeUnit = FeaturePreferredSizeUnit.Pixels,
                        SupportedModes = new[] { Modality.Modal },
                        PreferredMode = Modality.Modal
                    },
                    RequiredPrimitives = new List<string>
                    {
                        "presentation.insertPitchbookPowerPointSlidesFromBase64",
                        "presentation.addShapeTags",
                        "presentation.getExcelAvailability",
                        "presentation.refreshShapeLinks",
                        "userFileSystem.writeFileFromBase64",
                        "userFileSystem.showDirectoryPicker",
                        "dialog.closeDialog"
                    }
                }},
                {"StripProfilesCompanySelector", new FeatureDefinition
                {
                    Version = "1.0.0",
                    Id = "StripProfilesCompanySelector",
                    Service = new LimaServiceType
                    {
                        ServiceName = "smart-slide-web-my",
                        ServicePath = "/stripProfileCompanySelector",
                    },
                    UI = new DialogOptions
                    {
                        Title = "Select Companies",
                        HeightPx = 510,
                        WidthPx = 940,
                        PreferredSizeUnit = FeaturePreferredSizeUnit.Pixels,
                        SupportedModes = new[] { Modality.Modal },
                        PreferredMode = Modality.Modal
                    },
                    RequiredPrimitives = new List<string>
                    {
                        "presentation.insertPitchbookPowerPointSlidesFromBase64",
                        "presentation.addShapeTags",
                        "presentation.getExcelAvailability",
                        "presentation.refreshShapeLinks",
                        "userFileSystem.writeFileFromBase64",
                        "userFileSystem.showDirectoryPicker",
                        "dialog.closeDialog"
                    }
                }},
                {"SlideAssistantContentSelector", new FeatureDefinition
                {
                    Version = "1.0.0",
                    Id = "SlideAssistantContentSelector",
                    Service = new LimaServiceType
                    {
                        ServiceName = "smart-slide-web-my",
                        ServicePath = "/contentSelector",
                    },
                    UI = new DialogOptions
                    {
                        Title = "Smart Component Content",
                        HeightPx = 510,
                        WidthPx = 940,
                        PreferredSizeUnit = FeaturePreferredSizeUnit.Pixels,
                        SupportedModes = new[] { Modality.Modal },
                        PreferredMode = Modality.Modal
                    },
                    RequiredPrimitives = new List<string>
                    {
                        "presentation.insertPitchbookPowerPointSlidesFromBase64",
                        "presentation.addShapeTags",
                        "presentation.getExcelAvailability",
                        "presentation.refreshShapeLinks",
                        "userFileSystem.writeFileFromBase64",
                        "userFileSystem.showDirectoryPicker",
                        "dialog.closeDialog"
                    }
                }},
                {"SlideAssistantStandardSlidesSelector", new FeatureDefinition
                {
                    Version = "1.0.0",
                    Id = "SlideAssistantStandardSlidesSelector",
                    Service = new LimaServiceType
                    {
                        ServiceName = "smart-slide-web-my",
                        ServicePath = "/slideSelector",
                    },
                    UI = new DialogOptions
                    {
                        Title = "Select a Slide",
                        HeightPx = 510,
                        WidthPx = 940,
                        PreferredSizeUnit = FeaturePreferredSizeUnit.Pixels,
                        SupportedModes = new[] { Modality.Modal },
                        PreferredMode = Modality.Modal
                    },
                    RequiredPrimitives = new List<string>{}
                }},
                {"SlideCheck", new FeatureDefinition
                {
                    Id = "SlideCheck",
                    Service = new LimaServiceType
                    {
                        ServiceName = "slide-check-web-my",
                    },
                    UI = new SidebarOptions
                    {
                        Title = "Slide Check",
                        ApvKey = "SlideCheckDev",
                        SupportedApps =
                        {
                            Presentation = new SidebarSupportedAppsOptions()
                        }
                    }
                }},
                {"ClientAssist", new FeatureDefinition
                {
                    Id = "ClientAssist",
                    Service = new LimaServiceType
                    {
                        ServiceName = "oi-remote-iframe-my",
                        ServicePath = "/client-assist"
                    },
                    UI = new SidebarOptions
                    {
                        Title = "BelreVo Support",
                        ApvKey = "ClientAssistOffice",
                        SupportedApps =
                        {
                            Spreadsheet = new SidebarSupportedAppsOptions(),
                            Presentation = new SidebarSupportedAppsOptions(),
                            Document = new SidebarSupportedAppsOptions()
                        }
                    }
                }},
                {"LogoIntern", new FeatureDefinition
                {
                    Id = "LogoIntern",
                    Service = new LimaServiceType
                    {
                        ServiceName = "oi-remote-iframe-my",
                        ServicePath = "/logointern"
                    },
                    UI = new SidebarOptions
                    {
                        Title = "LogoIntern",
                        SupportedApps = new SidebarSupportedApps
                        {
                            Presentation = new SidebarSupportedAppsOptions
                            {
                                ApvKey = "LogoInternSidebar"
                            }
                        }
                    },
                    RequiredPrimitives = new List<string>()
                }},
                {"Finster", new FeatureDefinition
                {
                    Id = "Finster",
                    Service = new LimaServiceType
                    {
                        ServiceName = "oi-remote-iframe-my",
                        ServicePath = "/finster"
                    },
                    UI = new SidebarOptions
                    {
                        Title = "BelreVo AI",
                        SupportedApps = new SidebarSupportedApps
                        {
                            Spreadsheet = new SidebarSupportedAppsOptions
                            {
                                ApvKey = "EnableFinsterExcel"
                            },
                            Presentation = new SidebarSupportedAppsOptions
                            {
                                ApvKey = "EnableFinsterPpt"
                            }
                        }
                    },
                    RequiredPrimitives = new List<string>()
                }},
                {"ModelCheck", new FeatureDefinition {
                    Id = "ModelCheck",
                    Service = new LimaServiceType {
                        ServiceName = "slide-check-web-my",
                    },
                    UI = new SidebarOptions {
                        Title = "Model Check",
                        ApvKey = "ModelCheck",
                        SupportedApps = {
                            Spreadsheet = new SidebarSupportedAppsOptions(),
                        },
                    },
                }},
            };

            // Read once per store, with false passed as the default. When the flag is true, two
            // tester sidebars are added on oi-remote-tester-my: one listing only Spreadsheet with
            // path "/spreadsheet", the other only Presentation with path "/presentation".
            if (_regKeySettingsHelper.GetBoolRegKeySetting("Sidebar\\Settings", "EnableOiRemoteTester", false))
            {
                // Sets no ApvKey, so when neither level supplies one, the product-validity check
                // passes and only host support decides.
                features.Add("OiRemoteTesterExcel", new FeatureDefinition
                {
                    Id = "OiRemoteTesterExcel",
                    Service = new LimaServiceType
                    {
                        ServiceName = "oi-remote-tester-my",
                        ServicePath = "/spreadsheet"
                    },
                    UI = new SidebarOptions
                    {
                        Title = "Oi Remote Tester",
                        SupportedApps = new SidebarSupportedApps
                        {
                            Spreadsheet = new SidebarSupportedAppsOptions()
                        }
                    }
                });

                // Uses Add like the initializer, so this id must not collide with any built-in
                // key.
                features.Add("OiRemoteTesterPowerPoint", new FeatureDefinition
                {
                    Id = "OiRemoteTesterPowerPoint",
                    Service = new LimaServiceType
                    {
                        ServiceName = "oi-remote-tester-my",
                        ServicePath = "/presentation"
                    },
                    UI = new SidebarOptions
                    {
                        Title = "Oi Remote Tester",
                        SupportedApps = new SidebarSupportedApps
                        {
                            Presentation = new SidebarSupportedAppsOptions()
                        }
                    }
                });
            }

            // Returned as a Dictionary but stored through the read-only interface, so the rest of
            // the store only reads it.
            return features;
        }
    }
}
