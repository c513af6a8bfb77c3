using IXLAVO.Integriti.Integration.Interface;

namespace PanasonicVideoInsightCCTVPlugin
{
    /// <summary>Data of the PtzPreset command: the preset the camera is sent to.</summary>
    public class PanasonicVideoInsightPtzCommandData : BaseCommand
    {
        /// <summary>The preset's number on the camera.</summary>
        public int Uri { get; set; }
    }

    /// <summary>A rule (a task of the service) that the TriggerRule command fires.</summary>
    public class PanasonicVIRule
    {
        public long PanasonicVIRuleId { get; set; }
        public string PanasonicVIRuleName { get; set; }
    }

    /// <summary>Data of the TriggerRule command: the rule it fires.</summary>
    public class PanasonicVITriggerRuleCommandData : BaseCommand
    {
        /// <summary>The task id on the recorder.</summary>
        public long Id { get; set; }

        public PanasonicVIRule Rule { get; set; } = new PanasonicVIRule();

        public void FromTask(Task task)
        {
            Rule = new PanasonicVIRule { PanasonicVIRuleId = task.TaskID, PanasonicVIRuleName = task.Name };
        }
    }
}
