/*
 * Signature that subscribers to the listener's assay event must match.
 */
namespace Tools
{
	public delegate void AssayEventMessageHandler(object sender, AssayEventMessageEventArgs e);
}
