/*
 * A drop-down control for editing the trigger-rule command. Edit loads a recorder's stored trigger
 * rules and preselects the command's rule by id. From then on, every selection writes the chosen
 * rule and its id back into the command object Edit was given.
 */
using System.Linq;
using System.Windows.Forms;

namespace PanasonicVideoInsightCCTVPlugin
{
    /// <summary>The TriggerRule command's edit control: picks one of the recorder's trigger rules.</summary>
    public class ctlEditEventCommand : UserControl
    {
        readonly ComboBox _rules = new ComboBox
        {
            Dock = DockStyle.Top,
            DropDownStyle = ComboBoxStyle.DropDownList,
            DisplayMember = nameof(PanasonicVIRule.PanasonicVIRuleName)
        };

        public ctlEditEventCommand()
        {
            Controls.Add(_rules);
            // Every selection change copies the picked rule into whichever Command is current,
            // including the change Edit itself causes. When the selection is cleared, SelectedItem
            // is null and the command is left as it was.
            _rules.SelectedIndexChanged += (s, e) =>
            {
                if (_rules.SelectedItem is PanasonicVIRule rule)
                {
                    Command.Id = rule.PanasonicVIRuleId;
                    Command.Rule = rule;
                }
            };
        }

        public PanasonicVITriggerRuleCommandData Command { get; private set; } = new PanasonicVITriggerRuleCommandData();

        /// <summary>Shows the recorder's trigger rules with the command's rule selected.</summary>
        public void Edit(PanasonicVideoInsightRecorderData recorder, PanasonicVITriggerRuleCommandData command)
        {
            // Command is replaced before the list changes, so the selection made at the end of
            // Edit updates the edited command and not the previous one.
            Command = command;
            _rules.Items.Clear();
            _rules.Items.AddRange(recorder.TriggerRules.ToArray());
            // If no stored rule has the command's rule id, FirstOrDefault gives null and nothing
            // is selected, so the command keeps its own Rule.
            _rules.SelectedItem = recorder.TriggerRules.FirstOrDefault(r => r.PanasonicVIRuleId == command.Rule.PanasonicVIRuleId);
        }
    }
}
