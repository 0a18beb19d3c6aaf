/*
 * Carries one search result's group, texts, glyph and open action.
 */
using System;

namespace Zenretra.UI
{
    public class SearchHit { public string Group, Title, Detail, Glyph; public Action Open; }
}
