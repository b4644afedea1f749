// Stand-in for the Act! SDK: namespaces the plug-in's files import without using any of their types.
namespace Act.Framework.Access { internal static class NamespaceAnchor { } }
namespace Act.Framework.Access.Authorisation { internal static class NamespaceAnchor { } }
namespace Act.Framework.AccessControl { internal static class NamespaceAnchor { } }
namespace Act.Framework.Events { internal static class NamespaceAnchor { } }
namespace Act.Framework.SearchPatterns { internal static class NamespaceAnchor { } }
namespace Act.Framework.Specifications { internal static class NamespaceAnchor { } }
namespace Act.Framework.Plugins { internal static class NamespaceAnchor { } }
namespace Act.Framework.Licensing { internal static class NamespaceAnchor { } }
namespace Act.Framework.LocalSettings.Theme { internal static class NamespaceAnchor { } }
namespace Act.Framework.Preferences { internal static class NamespaceAnchor { } }
namespace Act.Framework.Security { internal static class NamespaceAnchor { } }
namespace Act.Framework.Serialization { internal static class NamespaceAnchor { } }
namespace Act.Framework.Directory { internal static class NamespaceAnchor { } }
namespace Act.Framework.Editor { internal static class NamespaceAnchor { } }
namespace Act.Framework.Databases { internal static class NamespaceAnchor { } }
namespace Act.Framework.Reports { internal static class NamespaceAnchor { } }
namespace Act.Framework.Sql.Queries { internal static class NamespaceAnchor { } }
