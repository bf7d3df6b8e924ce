using System.Collections.Generic;

namespace Registration.PublicRegistration.Client.NetFramework {
    using System = global::System;
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.0.8.0 (NJsonSchema v11.0.1.0 (Newtonsoft.Json v13.0.0.0))")]
    public class Registration
    {
        [System.Text.Json.Serialization.JsonPropertyName("errors")]
        public System.Collections.Generic.IDictionary<string, string>? Errors { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("error")]
        public string? Error { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("id")]
        public System.Guid? Id { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("idError")]
        public string? IdError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("accountID")]
        public System.Guid? AccountID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("accountIDError")]
        public string? AccountIDError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("account")]
        public RegistrationAccountBase? Account { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("siteID")]
        public System.Guid? SiteID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("siteIDError")]
        public string? SiteIDError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("brandID")]
        public System.Guid? BrandID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("brandName")]
        public string? BrandName { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("brandError")]
        public string? BrandError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("productID")]
        public System.Guid? ProductID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("productName")]
        public string? ProductName { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("productError")]
        public string? ProductError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("serialNumbers")]
        public System.Collections.Generic.ICollection<SerialNumberRegistration>? SerialNumbers { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("unlockSeeds")]
        public System.Collections.Generic.ICollection<UnlockKeySeedValue>? UnlockSeeds { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("versionValue")]
        public string? VersionValue { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("versionID")]
        public System.Guid? VersionID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("versionError")]
        public string? VersionError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("operatingSystemId")]
        public System.Guid? OperatingSystemId { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("operatingSystemName")]
        public string? OperatingSystemName { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("operatingSystemError")]
        public string? OperatingSystemError { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("registeredFeatures")]
        public System.Collections.Generic.ICollection<RegisteredFeature>? RegisteredFeatures { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("registeredSupportProducts")]
        public System.Collections.Generic.ICollection<RegisteredSupportProduct>? RegisteredSupportProducts { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("dateRegistered")]
        public System.DateTimeOffset? DateRegistered { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("lastUpdated")]
        public System.DateTimeOffset? LastUpdated { get; set; } 

    
    }
}
