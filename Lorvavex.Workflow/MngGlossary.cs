/*
 * Looks up localized text through one shared glossary instance, created when MngGlossary is first
 * used.
 */
using DrataVia.Globalization;
namespace Lorvavex.Workflow
{
    public class LocalGlossary : GlossaryFactory
    {
        public LocalGlossary() : base() { }
    }

    public static class MngGlossary
    {
        private static LocalGlossary myGlossary = new LocalGlossary();
        public static string GetText(string textKey)
        {
            return myGlossary.GetText(textKey, null);
        }
    }
}
