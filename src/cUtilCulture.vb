''' <summary>
''' Maps culture codes of the form language-zone to display names using three shared tables: a
''' language table keyed by lowercase codes, a zone table keyed by uppercase codes, and a list of
''' accepted lowercase culture codes. Dictionary and List lookups here compare strings
''' case-sensitively, so each method lowers or uppers its input and trims it before searching. The
''' language and zone lookups accept either a bare code or a full culture code and take the relevant
''' half of it. The culture lookup first checks the whole code against the accepted list and then
''' resolves both halves through the two dictionaries. All three tables are public shared fields, so
''' any change made to them elsewhere affects every lookup for the life of the process.
''' </summary>
Public Class cUtilCulture
    '*******************************************************************
    'Nombre:        Languajes
    'Fecha:         17/01/2013
    'Descripción:   Idiomas up to the last version of .Net
    '*******************************************************************
    Public Shared Languajes As New Dictionary(Of String, String) From {
        {"af", "¬Afrikaans "},
        {"sq", "¬Albanés"},
        {"ar", "¬Árabe"},
        {"hy", "¬Armenio"},
        {"eu", "¬Euskera"},
        {"be", "¬Bieloruso"},
        {"bg", "¬Búlgaro"},
        {"ca", "¬Catalán"},
        {"zh", "¬Chino"},
        {"hr", "¬Croata"},
        {"cs", "¬Checo"},
        {"da", "¬Danés"},
        {"nl", "¬Holandés"},
        {"en", "¬Inglés"},
        {"et", "¬Estonio"},
        {"fo", "¬Faroese "},
        {"fa", "¬Farsi "},
        {"fi", "¬Finés"},
        {"fr", "¬Francés"},
        {"gl", "¬Gallego"},
        {"ka", "¬Georgiano"},
        {"de", "¬Alemán"},
        {"el", "¬Griego"},
        {"gu", "¬Gujarati "},
        {"he", "¬Hebreo"},
        {"hi", "¬Hindi "},
        {"hu", "¬Húngaro"},
        {"is", "¬Islandés"},
        {"id", "¬Indonesio"},
        {"it", "¬Italiano"},
        {"ja", "¬Japonés"},
        {"kn", "¬canarés"},
        {"kk", "¬Kazako "},
        {"ko", "¬Coreano"},
        {"ky", "¬Kyrgyz "},
        {"lv", "¬Latvian "},
        {"lt", "¬Lituano"},
        {"mk", "¬Macedonio"},
        {"ms", "¬Malayo"},
        {"mr", "¬Marathi "},
        {"mn", "¬Mongol"},
        {"nb", "¬Noruego (Bokmål) "},
        {"nn", "¬Noruego (Nynorsk) "},
        {"pl", "¬Polaco"},
        {"pt", "¬Portugues"},
        {"pa", "¬Punjabi "},
        {"ro", "¬Rumano"},
        {"ru", "¬Ruso"},
        {"sa", "¬Sánscrito "},
        {"sk", "¬Eslovaco"},
        {"sl", "¬Esloveno"},
        {"es", "¬Español"},
        {"sw", "¬Swahili "},
        {"sv", "¬Sueco"},
        {"syr", "¬Sisrio"},
        {"ta", "¬Tamil "},
        {"tt", "¬Tatar "},
        {"te", "¬Telugu "},
        {"th", "¬Thai "},
        {"tr", "¬Turco"},
        {"uk", "¬Ucraniano"},
        {"ur", "¬Urdu "},
        {"vi", "¬Vietnamita "}
    }

    '*******************************************************************
    'Nombre:        Zones
    'Fecha:         17/01/2013
    'Descripción:   Zonas up to the last version of .Net
    '*******************************************************************
    Public Shared Zones As New Dictionary(Of String, String) From {
        {"ZA", "¬Sudáfrica"},
        {"AL", "¬Albania"},
        {"DZ", "¬Argelia"},
        {"BH", "¬Bahrain"},
        {"EG", "¬Egipto"},
        {"IQ", "¬Iraq"},
        {"JO", "¬Joradania"},
        {"KW", "¬Kuwait"},
        {"LB", "¬Líbano"},
        {"LY", "¬Libia"},
        {"MA", "¬Marruecos"},
        {"OM", "¬Oman"},
        {"QA", "¬Qatar"},
        {"SA", "¬Arabia Saudí"},
        {"SY", "¬Siria"},
        {"TN", "¬Tunez"},
        {"AE", "¬Emiratos Árabes Unidos"},
        {"YE", "¬Yemen"},
        {"AM", "¬Armenia"},
        {"BY", "¬Bielorusia"},
        {"BG", "¬Bulgaria"},
        {"ES", "¬España"},
        {"CN", "¬China"},
        {"HK", "¬Hong Kong"},
        {"MO", "¬Macao"},
        {"SG", "¬Sigapur"},
        {"TW", "¬Taiwan"},
        {"HR", "¬Croacia"},
        {"CZ", "¬República Checa"},
        {"DK", "¬Dinamarca"},
        {"MV", "¬Maldivas"},
        {"BE", "¬Belgica"},
        {"NL", "¬Paises bajos"},
        {"AU", "¬Australia"},
        {"BZ", "¬Belize"},
        {"CA", "¬Canadá"},
        {"CB", "¬Caribe"},
        {"IE", "¬Irlanda"},
        {"JM", "¬Jamaica"},
        {"NZ", "¬Nueva Zelanda"},
        {"PH", "¬Filipinas"},
        {"TT", "¬Trinidad y Tobago"},
        {"GB", "¬Reino Unido"},
        {"US", "¬Estados Unidos"},
        {"ZW", "¬Zimbawe"},
        {"EE", "¬Estonia"},
        {"FO", "¬Islas Faroe"},
        {"IR", "¬Irán"},
        {"FI", "¬Finlandia"},
        {"FR", "¬Francia"},
        {"LU", "¬Luxemburgo"},
        {"MC", "¬Mónaco"},
        {"CH", "¬Suiza"},
        {"GE", "¬Georgia"},
        {"AT", "¬Austria"},
        {"DE", "¬Alemania"},
        {"LI", "¬Liechtenstein"},
        {"GR", "¬Grecia"},
        {"IN", "¬India"},
        {"IL", "¬Israel"},
        {"HU", "¬Hungria"},
        {"IS", "¬Islandia"},
        {"ID", "¬Indonesia"},
        {"IT", "¬Italia"},
        {"JP", "¬Japón"},
        {"KZ", "¬ Kazakhstan"},
        {"KR", "¬Corea"},
        {"LV", "¬Letonia"},
        {"LT", "¬Lituania"},
        {"MK", "¬Macedonia"},
        {"BN", "¬Brunei"},
        {"MY", "¬Malasia"},
        {"MN", "¬Mongolia"},
        {"NO", "¬Noruega"},
        {"PL", "¬Polonia"},
        {"BR", "¬Brasíl"},
        {"PT", "¬Portugal"},
        {"RO", "¬Rumanía"},
        {"RU", "¬Rusia"},
        {"SK", "¬Eslovaquia"},
        {"SI", "¬Eslovenia"},
        {"AR", "¬Argentina"},
        {"BO", "¬Bolivia"},
        {"CL", "¬Chile"},
        {"CO", "¬Colombia"},
        {"CR", "¬Costa Rica"},
        {"DO", "¬Republica Dominicana"},
        {"EC", "¬Ecuador"},
        {"SV", "¬El Salvador"},
        {"GT", "¬Guatemala"},
        {"HN", "¬Honduras"},
        {"MX", "¬México"},
        {"NI", "¬Nicaragua"},
        {"PA", "¬Panamá"},
        {"PY", "¬Paraguay"},
        {"PE", "¬Perú"},
        {"PR", "¬Puerto Rico"},
        {"UY", "¬Uruguay"},
        {"VE", "¬Venezuela"},
        {"KE", "¬Kenya"},
        {"SE", "¬Suecia"},
        {"TH", "¬Thailandia"},
        {"TR", "¬Turquia"},
        {"UA", "¬Ukrania"},
        {"PK", "¬Pakistán"},
        {"VN", "¬Vietnam"}
    }

    '*******************************************************************
    'Nombre:        ValidCultures
    'Fecha:         17/01/2013
    'Descripción:   cultures up to the last version of .Net
    '*******************************************************************
    Public Shared ValidCultures As New List(Of String) From {
        "af-za",
        "sq-al",
        "ar-dz",
        "ar-bh",
        "ar-eg",
        "ar-iq",
        "ar-jo",
        "ar-kw",
        "ar-lb",
        "ar-ly",
        "ar-ma",
        "ar-om",
        "ar-qa",
        "ar-sa",
        "ar-sy",
        "ar-tn",
        "ar-ae",
        "ar-ye",
        "hy-am",
        "eu-es",
        "be-by",
        "bg-bg",
        "ca-es",
        "zh-cn",
        "zh-hk",
        "zh-mo",
        "zh-sg",
        "zh-tw",
        "hr-hr",
        "cs-cz",
        "da-dk",
        "div-mv",
        "nl-be",
        "nl-nl",
        "en-au",
        "en-bz",
        "en-ca",
        "en-cb",
        "en-ie",
        "en-jm",
        "en-nz",
        "en-ph",
        "en-za",
        "en-tt",
        "en-gb",
        "en-us",
        "en-zw",
        "et-ee",
        "fo-fo",
        "fa-ir",
        "fi-fi",
        "fr-be",
        "fr-ca",
        "fr-fr",
        "fr-lu",
        "fr-mc",
        "fr-ch",
        "gl-es",
        "ka-ge",
        "de-at",
        "de-de",
        "de-li",
        "de-lu",
        "de-ch",
        "el-gr",
        "gu-in",
        "he-il",
        "hi-in",
        "hu-hu",
        "is-is",
        "id-id",
        "it-it",
        "it-ch",
        "ja-jp",
        "kn-in",
        "kk-kz",
        "ko-kr",
        "ky-kz",
        "lv-lv",
        "lt-lt",
        "mk-mk",
        "ms-bn",
        "ms-my",
        "mr-in",
        "mn-mn",
        "nb-no",
        "nn-no",
        "pl-pl",
        "pt-br",
        "pt-pt",
        "pa-in",
        "ro-ro",
        "ru-ru",
        "sa-in",
        "sk-sk",
        "sl-si",
        "es-ar",
        "es-bo",
        "es-cl",
        "es-co",
        "es-cr",
        "es-do",
        "es-ec",
        "es-sv",
        "es-gt",
        "es-hn",
        "es-mx",
        "es-ni",
        "es-pa",
        "es-py",
        "es-pe",
        "es-pr",
        "es-es",
        "es-uy",
        "es-ve",
        "sw-ke",
        "sv-fi",
        "sv-se",
        "syr-sy",
        "ta-in",
        "tt-ru",
        "te-in",
        "th-th",
        "tr-tr",
        "uk-ua",
        "ur-pk",
        "vi-vn"
    }

    '*******************************************************************
    'Nombre:        EsCulturaValida
    'Fecha:         17/01/2013
    'Descripción:   indica si el string pasado es una cultura válida
    '*******************************************************************
    Public Shared Function EsCulturaValida(ByVal strCultura As String) As Boolean
        ' Input that cUtilCadena.IsNull treats as null is rejected here, before any string member
        ' is called on it.
        If cUtilCadena.IsNull(strCultura) Then Return False
        ' The list holds only lowercase entries and Contains compares exactly, so " ES-co "
        ' becomes "es-co" and matches, while "es_co" or a bare "es" does not.
        Return ValidCultures.Contains(strCultura.ToLower().Trim())
    End Function


    '*******************************************************************
    'Nombre:        GetZoneNameXCode
    'Fecha:         17/01/2013
    'Descripción:   devuelve el nombre de zona dado su código, ejemplo :ES, CO, MX, US
    '*******************************************************************
    Public Shared Function GetZoneNameXCode(strZoneCode As String) As String
        ' Returns an empty string rather than Nothing, so callers can concatenate the result
        ' without a null check.
        If cUtilCadena.IsNull(strZoneCode) Then Return String.Empty
        ' A full culture code is cut down to its zone part; a bare zone code such as "MX" skips
        ' this step.
        If strZoneCode.Contains("-") Then
            ' Takes the part after the first hyphen: "es-co" gives "co", and "es-" gives an empty
            ' string that fails the key check below; anything after a second hyphen is dropped.
            strZoneCode = strZoneCode.Split("-")(1)
        End If
        strZoneCode = strZoneCode.ToLower().Trim()
        ' Zone keys are stored uppercase, so "co" is looked up as "CO"; an unknown zone returns an
        ' empty string instead of letting the indexer throw KeyNotFoundException.
        If Not Zones.ContainsKey(strZoneCode.ToUpper().Trim()) Then
            Return String.Empty
        End If
        ' For "es-co" the trace is "co" to "CO" to "¬Colombia". The stored name comes back exactly
        ' as held, leading ¬ included, whereas GetCultureNameXCode passes its names through
        ' cUtilCadena.SubcadenaParaTraducir.
        Return Zones(strZoneCode.ToUpper().Trim())
    End Function


    '*******************************************************************
    'Nombre:        GetLanguajeNameXCode
    'Fecha:         17/01/2013
    'Descripción:   devuelve el nombre de idioma dado su código, ejemplo :es, en,...
    '*******************************************************************
    Public Shared Function GetLanguajeNameXCode(strLangCode As String) As String
        If cUtilCadena.IsNull(strLangCode) Then Return String.Empty
        ' A full culture code is cut down to its language part; a bare code such as "en" skips
        ' this step.
        If strLangCode.Contains("-") Then
            ' Index 0 is the text before the first hyphen, so "EN-us" gives "EN".
            strLangCode = strLangCode.Split("-")(0)
        End If
        ' Language keys are stored lowercase, and this lowered value is the one the final indexer
        ' uses, so "EN" finds the "en" entry.
        strLangCode = strLangCode.ToLower().Trim()
        ' A code with no entry returns an empty string. For example, "div" appears in
        ' ValidCultures but has no language name here.
        If Not Languajes.ContainsKey(strLangCode.ToLower().Trim()) Then
            Return String.Empty
        End If
        ' For "EN-us" the trace is "EN" to "en" to "¬Inglés". Like the zone lookup, this returns
        ' the raw stored name, including trailing spaces such as in "¬Hindi ".
        Return Languajes(strLangCode)
    End Function

    '*******************************************************************
    'Nombre:        GetCultureNameXCode
    'Fecha:         17/01/2013
    'Descripción:   devuelve el nombre de la cultura , ejemplo :es-co, es-es... en la forma [idioma-zona]
    '*******************************************************************
    Public Shared Function GetCultureNameXCode(strCode As String) As String
        ' Only codes found in ValidCultures continue. A bare language or zone code therefore
        ' returns empty here, even though the two methods above accept one.
        If Not EsCulturaValida(strCode) Then Return String.Empty
        ' Every ValidCultures entry contains a hyphen, so a code that passed the check above also
        ' passes this one.
        If Not strCode.Contains("-") Then Return String.Empty

        'en esta parte obtenemos el nombre literal del idioma incluidos caracteres especiales
        Dim cdLang As String = strCode.Split("-")(0).ToLower().Trim()
        ' The second half is uppercased to match the Zones keys. Each ValidCultures entry has
        ' exactly one hyphen, so indexes 0 and 1 cover the whole code.
        Dim cdZone As String = strCode.Split("-")(1).ToUpper().Trim()
        ' When a half has no dictionary entry, the raw code is kept. For example, "div-mv" keeps
        ' "div" as its language, while "MV" resolves to "¬Maldivas".
        If Languajes.ContainsKey(cdLang.ToLower().Trim()) Then cdLang = Languajes(cdLang)
        ' Every zone suffix in ValidCultures has an entry in Zones, so this lookup replaces the
        ' zone code for each code that reaches here.
        If Zones.ContainsKey(cdZone.ToUpper().Trim()) Then cdZone = Zones(cdZone)
        ' Both halves go through cUtilCadena.SubcadenaParaTraducir before they are joined with a
        ' hyphen. For "es-co" that means the processed forms of "¬Español" and "¬Colombia";
        ' trailing spaces in stored names such as "¬Vietnamita " reach that call unchanged.
        Return cUtilCadena.SubcadenaParaTraducir(cdLang) & "-" & cUtilCadena.SubcadenaParaTraducir(cdZone)
    End Function

End Class
