/*
 * Holds one shared ConnectServerManager created at type load and a static LivePreviewViewer
 * reference that starts null.
 */
using ImpressionScribe.UserControls;

namespace ImpressionScribe {
	class Components {
		public Components() {
		}
		public static readonly ConnectServerManager ConnectServerManager = new ConnectServerManager();
		public static LivePreviewViewer LiveServerViewer = null;

	}
}
