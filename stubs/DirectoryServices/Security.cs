// Stand-in for System.DirectoryServices (see Ldap.cs): an entry's security descriptor and its
// access rules, on the framework's DirectoryObjectSecurity. DirectoryEntry.ObjectSecurity reads
// nTSecurityDescriptor; CommitChanges writes back the parts that changed.
using System.Security.AccessControl;
using System.Security.Principal;

namespace System.DirectoryServices
{
    [Flags]
    public enum ActiveDirectoryRights
    {
        /// <summary>
        /// Self (0x8), WriteDacl (0x40000), Synchronize and AccessSystemSecurity are defined in the
        /// framework's enum but not here, so a mask that holds them prints as a plain number.
        /// </summary>
        CreateChild = 0x1, DeleteChild = 0x2, ListChildren = 0x4, ReadProperty = 0x10, WriteProperty = 0x20,
        DeleteTree = 0x40, ListObject = 0x80, ExtendedRight = 0x100, Delete = 0x10000, ReadControl = 0x20000,
        GenericExecute = 0x20004, GenericWrite = 0x20028, GenericRead = 0x20094, WriteOwner = 0x80000, GenericAll = 0xF01FF
    }

    /// <summary>
    /// Only All exists here, while the framework's enum also has None, Descendents, SelfAndChildren
    /// and Children.
    /// </summary>
    public enum ActiveDirectorySecurityInheritance { All = 1 }

    public class ActiveDirectoryAccessRule : ObjectAccessRule
    {
        public ActiveDirectoryAccessRule(IdentityReference identity, ActiveDirectoryRights adRights, AccessControlType type)
            : this(identity, adRights, type, Guid.Empty) { }

        public ActiveDirectoryAccessRule(IdentityReference identity, ActiveDirectoryRights adRights, AccessControlType type, Guid objectType)
            : base(identity, (int)adRights, false, InheritanceFlags.None, PropagationFlags.None, objectType, Guid.Empty, type) { }

        /// <summary>All: the rule reaches the object and every object below it.</summary>
        public ActiveDirectoryAccessRule(IdentityReference identity, ActiveDirectoryRights adRights, AccessControlType type, ActiveDirectorySecurityInheritance inheritanceType)
            : base(identity, (int)adRights, false, InheritanceFlags.ContainerInherit, PropagationFlags.None, Guid.Empty, Guid.Empty, type) { }

        internal ActiveDirectoryAccessRule(IdentityReference identity, int accessMask, bool isInherited, InheritanceFlags inheritanceFlags,
            PropagationFlags propagationFlags, Guid objectType, Guid inheritedObjectType, AccessControlType type)
            : base(identity, accessMask, isInherited, inheritanceFlags, propagationFlags, objectType, inheritedObjectType, type) { }

        internal int Mask => AccessMask;
    }

    public class ActiveDirectorySecurity : DirectoryObjectSecurity
    {
        /// <summary>
        /// This internal constructor is the only one, so the class can be had only from descriptor
        /// bytes, while the framework's class also has a public parameterless constructor.
        /// </summary>
        internal ActiveDirectorySecurity(byte[] descriptor)
        {
            SetSecurityDescriptorBinaryForm(descriptor);
            // Mono's reader drops the DACL's protection flag: put it back as read, unmodified.
            if ((new RawSecurityDescriptor(descriptor, 0).ControlFlags & ControlFlags.DiscretionaryAclProtected) != 0)
            {
                SetAccessRuleProtection(true, true);
                WriteLock();
                try { AccessRulesModified = false; }
                finally { WriteUnlock(); }
            }
        }

        public override Type AccessRightType => typeof(ActiveDirectoryRights);
        public override Type AccessRuleType => typeof(ActiveDirectoryAccessRule);
        /// <summary>
        /// Audit rules are typed as plain ObjectAuditRule here, and both audit factories below
        /// throw NotSupportedException, while the framework's class builds ActiveDirectoryAuditRule
        /// objects.
        /// </summary>
        public override Type AuditRuleType => typeof(ObjectAuditRule);

        public override AccessRule AccessRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
            InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AccessControlType type) =>
            new ActiveDirectoryAccessRule(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, Guid.Empty, Guid.Empty, type);

        public override AccessRule AccessRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
            InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AccessControlType type, Guid objectType, Guid inheritedObjectType) =>
            new ActiveDirectoryAccessRule(identityReference, accessMask, isInherited, inheritanceFlags, propagationFlags, objectType, inheritedObjectType, type);

        public override AuditRule AuditRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
            InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AuditFlags flags) => throw new NotSupportedException();

        public override AuditRule AuditRuleFactory(IdentityReference identityReference, int accessMask, bool isInherited,
            InheritanceFlags inheritanceFlags, PropagationFlags propagationFlags, AuditFlags flags, Guid objectType, Guid inheritedObjectType) => throw new NotSupportedException();

        public void AddAccessRule(ActiveDirectoryAccessRule rule) => base.AddAccessRule(rule);
        /// <summary>Takes the rule's rights away from the explicit rules of its identity, type, inheritance and
        /// object type, dropping those left with none (Mono's DiscretionaryAcl does not remove object ACEs).</summary>
        public bool RemoveAccessRule(ActiveDirectoryAccessRule rule)
        {
            var sid = (SecurityIdentifier)rule.IdentityReference.Translate(typeof(SecurityIdentifier));
            var kept = new System.Collections.Generic.List<ActiveDirectoryAccessRule>();
            bool removed = false;
            foreach (ActiveDirectoryAccessRule held in GetAccessRules(true, false, typeof(SecurityIdentifier)))
            {
                if (!held.IdentityReference.Equals(sid)) continue;
                int mask = held.Mask;
                if (held.AccessControlType == rule.AccessControlType && held.InheritanceFlags == rule.InheritanceFlags
                    && held.ObjectType == rule.ObjectType && held.InheritedObjectType == rule.InheritedObjectType && (mask & rule.Mask) != 0)
                {
                    mask &= ~rule.Mask;
                    removed = true;
                }
                if (mask != 0) kept.Add(new ActiveDirectoryAccessRule(sid, mask, false, held.InheritanceFlags, held.PropagationFlags, held.ObjectType, held.InheritedObjectType, held.AccessControlType));
            }
            if (!removed) return false;
            PurgeAccessRules(sid);
            foreach (ActiveDirectoryAccessRule held in kept) base.AddAccessRule(held);
            return true;
        }

        /// <summary>The SD_FLAGS sections to write: owner 1, group 2, DACL 4.</summary>
        internal int ModifiedSections
        {
            get
            {
                ReadLock();
                try { return (OwnerModified ? 1 : 0) | (GroupModified ? 2 : 0) | (AccessRulesModified ? 4 : 0); }
                finally { ReadUnlock(); }
            }
        }
    }
}
