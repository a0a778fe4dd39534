// Stand-in for the host platform's licensing: the product registry holds no licence and can be
// given none, so every product reports that it is not licensed.
using System;
using System.Collections.Generic;
using System.Linq;
using Jade.Server.Licensing;
using Jade.Services.Licensing;

namespace Jade.Core.Licensing {
    public enum LicenseStatus {
        Valid,
        NotLicensed
    }

    public sealed class ProductStatus {
        public ProductStatus(LicenseStatus code, string message) {
            Code = code;
            Message = message;
        }

        public LicenseStatus Code { get; }
        public string Message { get; }
    }

    public abstract class Product {
        protected Product(Guid id, string name) {
            ID = id;
            Name = name;
        }

        public Guid ID { get; }
        public string Name { get; }

        public ProductStatus GetStatus() => ProductRegistry.GetLicense(ID, true) == null
            ? new ProductStatus(LicenseStatus.NotLicensed, $"{Name} is not licensed.")
            : new ProductStatus(LicenseStatus.Valid, "Valid");

        public virtual LicensePropertyCollection GetProperties() {
            var list = new LicensePropertyCollection();
            list.Add("Product", "Name", Name, "The product name.");
            list.Add("Product", "Status", GetStatus().Message, "The license status.");
            return list;
        }
    }

    public sealed class License {
        private License() {
        }

        public LicensedProduct Product { get; }
        public bool IsExpired { get; }

        public sealed class LicensedProduct {
            public Guid ID { get; }
            public PropertyCollection Properties { get; } = new PropertyCollection();
        }

        public sealed class PropertyCollection {
            readonly Dictionary<string, Property> items = new Dictionary<string, Property>();

            public Property this[string id] => items.TryGetValue(id, out var value) ? value : null;
        }

        public sealed class Property {
            public bool IsUnlimited { get; }
            public int? IntegerValue { get; }
        }
    }

    public abstract class ComplianceValidator {
        protected ComplianceValidator(int order) {
            Order = order;
        }

        public int Order { get; }

        protected abstract void Assert(License lic);
    }

    public class LicenseException : Exception {
        public LicenseException(string message) : base(message) {
        }
    }
}

namespace Jade.Server.Licensing {
    using Jade.Core.Licensing;

    public static class ProductRegistry {
        public static List<Product> Products { get; } = new List<Product>();
        public static List<ComplianceValidator> Validators { get; } = new List<ComplianceValidator>();

        // No licence can be installed here, so there is never one to return.
        public static License GetLicense(Guid productID, bool validate) => null;

        public static Product GetProduct(Guid productID) => Products.FirstOrDefault(p => p.ID == productID);
    }
}

namespace Jade.Services.Licensing {
    public sealed class LicenseProperty {
        public string Category { get; set; }
        public string Name { get; set; }
        public string Value { get; set; }
        public string Description { get; set; }
    }

    public sealed class LicensePropertyCollection : List<LicenseProperty> {
        public void Add(string category, string name, string value, string description) =>
            Add(new LicenseProperty { Category = category, Name = name, Value = value, Description = description });
    }
}
