namespace Registration.PublicRegistration.Client.NetFramework {
    using System = global::System;
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.0.8.0 (NJsonSchema v11.0.1.0 (Newtonsoft.Json v13.0.0.0))")]
    public class RegisteredSupportProduct
    {
        [System.Text.Json.Serialization.JsonPropertyName("supportProductID")]
        public System.Guid? SupportProductID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("supportProductName")]
        public string? SupportProductName { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("expirationDate")]
        public System.DateTimeOffset? ExpirationDate { get; set; } 

    
    }
}
