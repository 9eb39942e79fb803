namespace ElbeVex.Core
{
    public class CloudFolder
    {
        public string Id { get; set; } = string.Empty;

        public string Name { get; set; } = string.Empty;

        /// <summary>Path below the provider's root.</summary>
        public string RelativePath { get; set; } = string.Empty;
    }
}
