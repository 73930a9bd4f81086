/* PlainTextMatcher: the policy engine's native matcher of a plain-text term in a text.
   Both arguments are null-terminated UTF-8 strings (PolicyTester lower-cases them first);
   IsMatch returns non-zero where the pattern occurs in the text. */
#include <string.h>

int IsMatch(const char *toCompare, const char *pattern)
{
    return strstr(toCompare, pattern) != NULL;
}
