/*
 * Lists the trace levels INFO, ERROR and DEBUG.
 */
namespace lanriVik {
	public enum TraceType {
		INFO,
		ERROR,
		DEBUG
	};
}
