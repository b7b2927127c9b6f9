Namespace Utility
End Namespace
