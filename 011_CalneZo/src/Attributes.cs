using System;

namespace CalneZo
{
    /// <summary>The documentation group a controller belongs to.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class GroupNameAttribute : Attribute
    {
        public string Name { get; }
        public GroupNameAttribute(string name) { Name = name; }
    }

    /// <summary>The UMAPI role level a controller's caller must be granted.</summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method)]
    public class UmapiRoleAttribute : Attribute
    {
        public UmapiRoleLevel Level { get; }
        public UmapiRoleAttribute(UmapiRoleLevel level) { Level = level; }
    }

    /// <summary>The licence a controller needs.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class LicenceModeAttribute : Attribute
    {
        public LicenceProfil Profil { get; }
        public LicenceModeAttribute(LicenceProfil profil) { Profil = profil; }
    }

    /// <summary>Whether the member's JSON name is lower-cased (the default) or kept as written.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public class ForceLowerCaseAttribute : Attribute
    {
        public bool Force { get; }
        public ForceLowerCaseAttribute(bool force) { Force = force; }
    }
}
