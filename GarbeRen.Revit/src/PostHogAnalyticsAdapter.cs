using GarbeRen.Common.Interfaces;
using GarbeRen.PostHog;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Hands GarbeRen.Common's analytics calls (AnalyticsService) to the PostHog client of
    /// GarbeRen.PostHog, which ExtApp creates from appsettings.json when analytics is enabled.
    /// </summary>
    public class PostHogAnalyticsAdapter : IAnalyticsService
    {
        private readonly PostHogService postHog;

        public PostHogAnalyticsAdapter(PostHogService postHog)
        {
            this.postHog = postHog ?? throw new ArgumentNullException(nameof(postHog));
        }

        public void CaptureEvent(string eventName, Dictionary<string, string> properties) => postHog.Capture(eventName, properties);

        public void GroupIdentify(string groupType, string groupKey, Dictionary<string, string> groupProperties) => postHog.SetGroup(groupType, groupKey, groupProperties);

        public Task FlushAsync() => postHog.FlushAsync();

        /// <summary>Releases the client; ExtApp flushes before it shuts the service down.</summary>
        public void Shutdown() => postHog.Dispose();
    }
}
