// Stands in for the Xbim.Ifc4 utility and actor classes (not served here): the compressed GlobalId text, and the
// owner history (person, organisation, application) that new rooted entities get from the editor credentials,
// with their IFC4 attributes in schema order.
namespace Xbim.Ifc4.UtilityResource
{
    /// <summary>The IFC GlobalId: a GUID as 22 characters of the IFC base-64 alphabet.</summary>
    public static class IfcGloballyUniqueId
    {
        private const string Digits = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_$";

        /// <summary>The 128 bits of the GUID (in its hexadecimal text order): 2 bits in the first character, then 6 in each.</summary>
        public static string ConvertToBase64(Guid guid)
        {
            var value = System.Numerics.BigInteger.Parse("0" + guid.ToString("N"), System.Globalization.NumberStyles.HexNumber);
            var text = new char[22];
            for (int i = 21; i >= 0; i--) { text[i] = Digits[(int)(value % 64)]; value /= 64; }
            return new string(text);
        }
    }
    /// <summary>
    /// IFC4 gives the owner history a where rule tying ChangeAction to LastModifiedDate; this stub
    /// implements no IWhereRules, so the validator checks no such rule on the history that Of
    /// builds.
    /// </summary>
    public class IfcOwnerHistory : PersistEntity
    {
        public IfcPersonAndOrganization OwningUser { get; set; }
        public IfcApplication OwningApplication { get; set; }
        [Optional] public object State { get; set; }
        [Optional] public IfcChangeActionEnum? ChangeAction { get; set; }
        [Optional] public long? LastModifiedDate { get; set; }
        [Optional] public IfcPersonAndOrganization LastModifyingUser { get; set; }
        [Optional] public IfcApplication LastModifyingApplication { get; set; }
        public long CreationDate { get; set; }

        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<IfcStore, IfcOwnerHistory> histories = new();

        /// <summary>The store's owner history, made from its editor credentials on first use (none without credentials).</summary>
        internal static IfcOwnerHistory Of(IfcStore model)
        {
            if (histories.TryGetValue(model, out IfcOwnerHistory known)) return known;
            XbimEditorCredentials c = model.Credentials;
            if (c == null) return null;
            EntityCollection i = model.Instances;
            var person = i.New<IfcPerson>(); person.FamilyName = c.EditorsFamilyName;
            var organization = i.New<IfcOrganization>(); organization.Name = c.EditorsOrganisationName;
            var user = i.New<IfcPersonAndOrganization>(); user.ThePerson = person; user.TheOrganization = organization;
            var developer = i.New<IfcOrganization>(); developer.Name = c.ApplicationDevelopersName;
            var application = i.New<IfcApplication>();
            application.ApplicationDeveloper = developer; application.Version = c.ApplicationVersion;
            application.ApplicationFullName = c.ApplicationFullName; application.ApplicationIdentifier = c.ApplicationIdentifier;
            var history = i.New<IfcOwnerHistory>();
            history.OwningUser = user; history.OwningApplication = application; history.ChangeAction = IfcChangeActionEnum.ADDED;
            history.CreationDate = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            histories.Add(model, history);
            return history;
        }
    }
    public class IfcApplication : PersistEntity
    {
        public IfcOrganization ApplicationDeveloper { get; set; }
        public string Version { get; set; }
        public string ApplicationFullName { get; set; }
        public string ApplicationIdentifier { get; set; }
    }
}

namespace Xbim.Ifc4.ActorResource
{
    /// <summary>
    /// IFC4 requires a person to have at least one of Identification, FamilyName or GivenName by a
    /// where rule; this stub declares none, so a person with all three unset passes validation.
    /// </summary>
    public class IfcPerson : PersistEntity
    {
        [Optional] public string Identification { get; set; }
        [Optional] public string FamilyName { get; set; }
        [Optional] public string GivenName { get; set; }
        [Optional] public ItemSet<string> MiddleNames { get; set; } = new();
        [Optional] public ItemSet<string> PrefixTitles { get; set; } = new();
        [Optional] public ItemSet<string> SuffixTitles { get; set; } = new();
        [Optional] public ItemSet<IPersistEntity> Roles { get; set; } = new();
        [Optional] public ItemSet<IPersistEntity> Addresses { get; set; } = new();
    }
    public class IfcOrganization : PersistEntity
    {
        [Optional] public string Identification { get; set; }
        public string Name { get; set; }
        [Optional] public string Description { get; set; }
        [Optional] public ItemSet<IPersistEntity> Roles { get; set; } = new();
        [Optional] public ItemSet<IPersistEntity> Addresses { get; set; } = new();
    }
    public class IfcPersonAndOrganization : PersistEntity
    {
        public IfcPerson ThePerson { get; set; }
        public IfcOrganization TheOrganization { get; set; }
        [Optional] public ItemSet<IPersistEntity> Roles { get; set; } = new();
    }
}
