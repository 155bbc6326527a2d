// Namespaces that the library's files name in using directives (many of them in the generated cached views and
// query filters) and that hold nothing the files use. They are declared here so that the directives resolve.
namespace BelreVo.Containers { }
namespace BelreVo.OfficeExtractor.Core.Schema.Attributes { }
namespace BelreVo.OfficeExtractor.Core.Utilities.Object { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Data { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Factories { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Infrastructure { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Contracts { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Entities { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Interfaces { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.InteropDefinitions { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Querying { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Raw { }
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Semantics { }
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Utilities { }
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Caching { }
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extensions { }
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Directories { }
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Utilities { }
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Wrappers { }
namespace BelreVo.OfficeExtractor.Utilities { }
namespace BelreVo.Utilities.Atlas.Collections { }
