// The server's Clever configuration converter imports ServerApp.Clever.InternalModels; none of its types is used,
// so the namespace holds only this marker.
namespace ServerApp.Clever.InternalModels { internal static class NamespaceMarker { } }
