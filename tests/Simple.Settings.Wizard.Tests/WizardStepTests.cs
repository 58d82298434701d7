/*
 * Checks the index-field wizard's template rules through its view-models alone. Choosing a list
 * entry appends that entry's token to the field's template, and the template step's LastInstance
 * flag adds or removes a "---" marker that it reads straight from the template text.
 */
using Simple.OCREdit;
using Simple.Settings;
using Simple.Settings.Wizard;
using Xunit;

// Only view-model rules that load no WPF type: Mono has no PresentationCore or PresentationFramework.
public class WizardStepTests
{
    [Fact]
    public void TemplateChosenFromTheListFindsItsValueInTheSampleText()
    {
        var settings = new IndexFieldSettings { IndexField = new IndexField { Type = "OCR" } };
        settings.SelectedTemplate = "%SSN% (social security number)";
        // Only the token before the description is appended, so "%SSN% (social security number)"
        // adds "%SSN%".
        settings.AddTemplateCommand.Execute(null);
        Assert.Equal("%SSN%", settings.IndexField.Template);

        Assert.Equal("123-45-6789", new OCRMatch().SearchTemplate(settings.SampleText, settings.IndexField.Template));
    }

    [Fact]
    public void TemplatesAppendAndLastInstanceTogglesItsPrefix()
    {
        var settings = new IndexFieldSettings { IndexField = new IndexField { Template = "ID" } };
        var step = new IndexFieldTemplateVM(settings);
        settings.SelectedTemplate = "# (a digit)";
        settings.AddTemplateCommand.Execute(null);
        // A blank selection adds nothing, so the template stays "ID#".
        settings.SelectedTemplate = "  ";
        settings.AddTemplateCommand.Execute(null);
        Assert.Equal("ID#", settings.IndexField.Template);

        step.LastInstance = true;
        // Setting true twice still leaves a single marker.
        step.LastInstance = true;
        Assert.Equal("---ID#", settings.IndexField.Template);
        Assert.True(step.LastInstance);
        step.LastInstance = false;
        Assert.Equal("ID#", settings.IndexField.Template);

        // The marker is also found after a leading "^^^", and clearing it keeps the "^^^".
        settings.IndexField.Template = "^^^---[0-9]+";
        Assert.True(step.LastInstance);
        step.LastInstance = false;
        Assert.Equal("^^^[0-9]+", settings.IndexField.Template);
    }
}
