namespace Registration.PublicRegistration.Client.NetFramework {
    using System = global::System;
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.0.8.0 (NJsonSchema v11.0.1.0 (Newtonsoft.Json v13.0.0.0))")]
    public class RegistrationAccountBase
    {
        [System.Text.Json.Serialization.JsonPropertyName("id")]
        public System.Guid? Id { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("name")]
        public string? Name { get; set; } 

    
    }
}
