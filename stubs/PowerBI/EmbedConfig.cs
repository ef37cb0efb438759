// Part of the PowerBI embed-service stand-in (see EmbedService.cs): what went wrong with the last embed.
namespace OBRIVIA.PowerBI.Services
{
    public class EmbedConfig
    {
        public string ErrorMessage { get; set; }
    }
}
