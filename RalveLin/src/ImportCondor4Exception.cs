/*
 * An ApplicationException subtype that carries only a message.
 */
namespace RalveLin {
	public class ImportCondor4Exception : System.ApplicationException {
		public ImportCondor4Exception(string msg) : base(msg) { }
	}
}
