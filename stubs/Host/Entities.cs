// Stand-in for the host platform's entities, entity types, users and access control lists,
// all kept in the in-memory store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using HostStandIn;
using Jade.Data.Entities;
using Jade.Security;
using Newtonsoft.Json;
using ProspectDirector.Core.Files;
using ProspectDirector.Core.Security;

namespace Jade.Security {
    [Flags]
    public enum PermissionTypes {
        None = 0,
        Read = 1,
        Modify = 2,
        Create = 4,
        Delete = 8,
        AddChildren = 16
    }

    public enum ACLType {
        Direct,
        Inherited
    }
}

namespace Jade.Data.Entities {
    public abstract class ElementWithCustomId<T, TKey> where T : ElementWithCustomId<T, TKey> {
        public TKey Id { get; set; }
        public string CustomId { get; set; }

        public static T Load(string customId) =>
            HostStore.Elements<T>().FirstOrDefault(e => string.Equals(e.CustomId, customId, StringComparison.OrdinalIgnoreCase));
    }
}

namespace ProspectDirector.Core {
    public sealed class EntityType : ElementWithCustomId<EntityType, int> {
        public string Name { get; set; }
        public List<string> ParentTypes { get; set; } = new List<string>();
        public ACL ACL { get; set; } = new ACL();
        public bool IsSecurable { get; set; }
        public bool IsParentSecurityCopied { get; set; }
        public bool IsCreatorAdded { get; set; }
        public PermissionTypes CreatorAllowed { get; set; }
        public PermissionTypes CreatorDenied { get; set; }
        public int? DefaultDocTypeId { get; set; }

        [JsonIgnore]
        public DocumentType DefaultDocType => HostStore.Data.DocumentTypes.FirstOrDefault(d => d.Id == DefaultDocTypeId);

        public IEnumerable<EntityType> GetParentTypes() => HostStore.Data.EntityTypes.Where(t => ParentTypes.Contains(t.CustomId));

        public EntityBase CreateEntity(string name) {
            var entity = new EntityBase { Id = HostStore.NextId(HostStore.Data.Entities, e => e.Id), Name = name, TypeId = Id };
            HostStore.Data.Entities.Add(entity);
            return entity;
        }
    }

    public sealed class EntityBase {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public int TypeId { get; set; }
        public int? ParentId { get; set; }
        public ACL ACL { get; set; } = new ACL();

        [JsonIgnore]
        public EntityType Type => HostStore.Data.EntityTypes.First(t => t.Id == TypeId);

        [JsonIgnore]
        public Children Components => new Children(this);

        public static EntityBase Load(int id) => HostStore.Data.Entities.FirstOrDefault(e => e.Id == id);

        public static IList<int> Find(string entityType, string name) =>
            HostStore.Data.Entities.Where(e => string.Equals(e.Type.CustomId, entityType, StringComparison.OrdinalIgnoreCase)
                && string.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)).Select(e => e.Id).ToList();

        public sealed class Children {
            readonly EntityBase parent;

            internal Children(EntityBase parent) {
                this.parent = parent;
            }

            public void Add(EntityBase child) => child.ParentId = parent.Id;
        }
    }
}

namespace ProspectDirector.Core.Security {
    public sealed class User {
        public int Id { get; set; }
        public string Name { get; set; }

        public static User GetCurrentUser() => Load(HostStore.Data.CurrentUser);

        public static User Load(int id) => HostStore.Data.Users.FirstOrDefault(u => u.Id == id);

        public static IList<int> Find(string name) =>
            HostStore.Data.Users.Where(u => string.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase)).Select(u => u.Id).ToList();
    }

    public sealed class ACE {
        public int IdentityId { get; set; }
        public PermissionTypes Allowed { get; set; }
        public PermissionTypes Denied { get; set; }

        [JsonIgnore]
        public User Identity => User.Load(IdentityId);

        [JsonIgnore]
        public ACL ACL { get; internal set; }
    }

    [JsonObject]
    public sealed class ACL : IEnumerable<ACE> {
        public ACLType Type { get; set; }
        public List<ACE> Entries { get; set; } = new List<ACE>();

        public void Add(User identity, PermissionTypes allowed, PermissionTypes denied) =>
            Entries.Add(new ACE { IdentityId = identity.Id, Allowed = allowed, Denied = denied });

        public bool Contains(User identity) => Entries.Any(e => e.IdentityId == identity.Id);

        // Every requested permission must be allowed, and none denied, to the user.
        public bool HasPermissions(PermissionTypes perms, User user) {
            var mine = Entries.Where(e => e.IdentityId == user.Id).ToList();
            var allowed = mine.Aggregate(PermissionTypes.None, (p, e) => p | e.Allowed);
            var denied = mine.Aggregate(PermissionTypes.None, (p, e) => p | e.Denied);
            return (allowed & ~denied & perms) == perms;
        }

        public IEnumerator<ACE> GetEnumerator() {
            foreach (var entry in Entries) {
                entry.ACL = this;
                yield return entry;
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
