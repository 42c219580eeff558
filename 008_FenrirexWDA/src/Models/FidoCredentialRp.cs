/*
 * Relying party identity, an Id and a display Name, used in assertion and credential options.
 */
namespace Fenrirex.WDA.Models;

public sealed class FidoCredentialRp
{
    public string Name { get; set; }
    public string Id { get; set; }
}
