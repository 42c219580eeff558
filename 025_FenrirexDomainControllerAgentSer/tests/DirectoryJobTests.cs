using System.Diagnostics;
using System.DirectoryServices;
using System.Reflection;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.DomainControllerAgent.Service.Tests;

/// <summary>
/// The timed work against the directory that tools/directory.sh runs: the agent registering itself
/// on its first timer run, as the README's start runs it, and the random reset of the
/// flagged users' passwords, called behind the PSM licence and PDC emulator checks.
/// </summary>
[Collection("Machine")]
public class DirectoryJobTests
{
    private const string OldPassword = "Before-Reset-1";

    [Fact]
    public void TheStartedAgentRegistersItselfOnItsDomainControllerOnItsFirstTimerRun()
    {
        var connectionPoint = $"CN=FenrirexDCAgent,CN=DC1,OU=Domain Controllers,{Machine.DomainDn}";
        if (DirectoryEntry.Exists(Machine.Entry(connectionPoint).Path)) Machine.Entry(connectionPoint).DeleteTree();

        using var agent = Process.Start(new ProcessStartInfo(Path.Combine(Machine.Root, "025_FenrirexDomainControllerAgentSer", "dca.sh")) { UseShellExecute = false });
        try
        {
            // The first timer run comes 30 seconds after the start.
            for (var i = 0; i < 90 && !DirectoryEntry.Exists(Machine.Entry(connectionPoint).Path); i++) Thread.Sleep(1000);
        }
        finally
        {
            agent.Kill();
            agent.WaitForExit();
        }

        var manager = new DomainControllerManager(new ProcessSettings(ProcessType.DCAPService));
        manager.Load();
        Assert.Equal(typeof(Service).Assembly.GetName().Version.ToString(), manager.GetDomainControllerAgentDetails()[$"dc1.{Machine.Domain}"]);
    }

    private static string PasswordLastSet(string name) => Machine.Entry($"CN={name},CN=Users,{Machine.DomainDn}").Properties["pwdLastSet"].Value.ToString();

    [Fact]
    public void FlaggedUsersGetARandomPassword_TheOthersKeepTheirs()
    {
        var users = new[] { "dca-flagged", "dca-kept" };
        try
        {
            foreach (var name in users)
            {
                using (var entry = Machine.Entry($"CN=Users,{Machine.DomainDn}").Children.Add($"CN={name}", "user"))
                {
                    entry.Properties["sAMAccountName"].Value = name;
                    entry.CommitChanges();
                    entry.Invoke("SetPassword", OldPassword);
                    entry.Properties["userAccountControl"].Value = 0x200;
                    entry.CommitChanges();
                }

                using var user = new User($"{Machine.Domain}\\{name}");
                user.LoadBasic();
                user.PsmOnly = true;
                user.RandomiseAdPassword = name == "dca-flagged";
                user.Create();
            }

            var passwordsSet = users.Select(PasswordLastSet).ToArray();
            Thread.Sleep(100);

            typeof(Service).GetMethod("RandomiseUserPasswords", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(new Service(), [Machine.Domain]);

            // The directory takes the old password for a while after a reset (as Active Directory
            // does), so the reset shows in the time the password was last set.
            Assert.NotEqual(passwordsSet[0], PasswordLastSet(users[0]));
            Assert.Equal(passwordsSet[1], PasswordLastSet(users[1]));
        }
        finally
        {
            foreach (var name in users)
                if (DirectoryEntry.Exists(Machine.Entry($"CN={name},CN=Users,{Machine.DomainDn}").Path)) Machine.Entry($"CN={name},CN=Users,{Machine.DomainDn}").DeleteTree();
        }
    }
}
