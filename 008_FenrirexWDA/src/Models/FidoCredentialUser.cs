/*
 * User entity for credential creation: raw byte id, account name, display name and icon.
 */
namespace Fenrirex.WDA.Models;

public sealed class FidoCredentialUser
{
    public byte[] Id { get; set; }

    public string Name { get; set; }

    public string DisplayName { get; set; }

    public string Icon { get; set; }
}
