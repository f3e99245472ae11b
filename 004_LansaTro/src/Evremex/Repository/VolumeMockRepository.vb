Namespace Evremex.Repository


End Namespace
