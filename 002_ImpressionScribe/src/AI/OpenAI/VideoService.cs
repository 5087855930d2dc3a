/*
 * Empty service class with only a parameterless constructor.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;


namespace ImpressionScribe.AI.OpenAI
{
    public class VideoService
    {
        public VideoService()
        {
        }
    }
}
