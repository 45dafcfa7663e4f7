/*
 * Declares translation loading from a file path, lookup by id with an optional locale code, and
 * language selection and listing.
 */
using System.Collections.Generic;

namespace DotNetKit;

public interface ILocalizer
{
    void AddTranslations(string translationFilepath);

    string TranslateString(string id);

    string TranslateString(string id, string localeCode);

    void SetLanguage(string language);

    List<TeklaLanguage> GetAllLanguages();

    TeklaLanguage GetCurrentLanguage();

    bool IsUserLanguageChoiceRequired();
}
