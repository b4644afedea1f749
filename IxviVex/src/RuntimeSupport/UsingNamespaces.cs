// Namespaces the files name only in `using` directives (nothing in them is used); declared so those directives compile.
namespace IxviVex.Common.Windows.Forms { }
namespace IxviVex.Windows.Forms.Classes { }
namespace IxviVex.Library { }
namespace IxviVex.SMSApplication { }
namespace IxviVex.SMSLibrary { }
namespace ACT.UC.UM { }
namespace ACT.Core.Extensions { }
namespace PrinoLio.Interfaces.IntegrationTypes { }
namespace Ds.Security { }
