// The option pages' files import ServerApp.Settings; none of its types is used, so the namespace holds only this marker.
namespace ServerApp.Settings { internal static class NamespaceMarker { } }
