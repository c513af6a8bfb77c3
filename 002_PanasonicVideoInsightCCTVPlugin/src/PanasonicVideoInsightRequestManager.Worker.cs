using System;
using System.Collections.Generic;
using System.Linq;

namespace PanasonicVideoInsightCCTVPlugin
{
    public partial class PanasonicVideoInsightRequestManager
    {
        /// <summary>
        /// Runs a request on a pool thread and waits for it, so a caller on the UI thread never blocks
        /// the request's own continuations; the request's exception is rethrown as it is.
        /// </summary>
        private void RunOnWorker(Action action)
        {
            System.Threading.Tasks.Task.Run(action).GetAwaiter().GetResult();
        }

        /// <summary>The recorder's trigger rules: one per task the service lists.</summary>
        public List<PanasonicVIRule> GetTriggerRules()
        {
            return GetConfiguredTasks()
                .Select(t => new PanasonicVIRule { PanasonicVIRuleId = t.TaskID, PanasonicVIRuleName = t.Name })
                .ToList();
        }
    }
}
