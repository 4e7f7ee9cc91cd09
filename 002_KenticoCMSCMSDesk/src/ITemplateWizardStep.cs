using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Interface ITemplateWizardStep.
    /// </summary>
    public interface ITemplateWizardStep
    {
        /// <summary>
        /// Validates inputs and returns outcome.
        /// </summary>
        bool IsValid();
        /// <summary>
        /// Text for the heading of the wizard step.
        /// </summary>
        string GetStepHeader();
        /// <summary>
        /// Text describing the wizard step.
        /// </summary>
        string GetStepDescription();
    }
}
