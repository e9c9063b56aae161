/* Stands in for the native Windows DLLs the code declares (not to be had here), built by the
 * build with gcc into libbackendnative.so; each declaring assembly maps the DLL names to it with a
 * Mono <dllmap> in its .dll.config:
 *   kernel32.dll  GetThreadLocale  the LCID of the process's locale (LC_ALL, LC_MESSAGES, LANG)
 *                 ZeroMemory       fills a block with zeros
 *   COMMON.dll    LimitSqlW        turns a query into one page of it, numbered in SQLROWNUM
 *                                  (MariaDB: ROW_NUMBER() OVER (ORDER BY ...) and LIMIT/OFFSET)
 *   licence.dll   IsSbo1000        the licence check: always refuses */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <stdio.h>
#include <ctype.h>

typedef uint16_t wchar16;

static const struct { const char *name; int lcid; } s_locales[] = {
    {"fr_BE", 2060}, {"fr_CH", 4108}, {"fr_LU", 5132}, {"fr", 1036},
    {"en_GB", 2057}, {"en", 1033}, {"de_AT", 3079}, {"de_CH", 2055}, {"de", 1031},
    {"es", 3082}, {"it", 1040}, {"nl_BE", 2067}, {"nl", 1043}, {"pt", 2070}, {NULL, 0}};

int GetThreadLocale(void)
{
    const char *vars[] = {"LC_ALL", "LC_MESSAGES", "LANG"};
    for (int v = 0; v < 3; v++) {
        const char *value = getenv(vars[v]);
        if (value == NULL || *value == '\0')
            continue;
        for (int i = 0; s_locales[i].name; i++)
            if (strncmp(value, s_locales[i].name, strlen(s_locales[i].name)) == 0)
                return s_locales[i].lcid;
        break;
    }
    return 1033;
}

void ZeroMemory(void *p, uint32_t length)
{
    memset(p, 0, length);
}

int IsSbo1000(void)
{
    return 0;
}

static int is_word_char(wchar16 c)
{
    return c < 128 && (isalnum(c) || c == '_' || c == '.' || c == '$' || c == '#');
}

/* Case-insensitive match of an ASCII keyword at position i, as a whole word. */
static int keyword_at(const wchar16 *s, int len, int i, const char *kw)
{
    int n = (int)strlen(kw);
    if (i + n > len || (i > 0 && is_word_char(s[i - 1])))
        return 0;
    for (int k = 0; k < n; k++) {
        if (kw[k] == ' ') {
            if (s[i + k] >= 128 || !isspace(s[i + k]))
                return 0;
        } else if (s[i + k] >= 128 || toupper(s[i + k]) != kw[k])
            return 0;
    }
    return i + n == len || !is_word_char(s[i + n]);
}

static int append(wchar16 *out, int *pos, int max, const wchar16 *src, int n)
{
    if (*pos + n >= max)
        return 0;
    memcpy(out + *pos, src, n * sizeof(wchar16));
    *pos += n;
    return 1;
}

static int append_ascii(wchar16 *out, int *pos, int max, const char *src)
{
    for (; *src; src++) {
        if (*pos + 1 >= max)
            return 0;
        out[(*pos)++] = (wchar16)*src;
    }
    return 1;
}

int LimitSqlW(const wchar16 *sql, int pageSize, int pageNum, wchar16 *out, int outLen, int typeDb)
{
    int len = 0, depth = 0, quoted = 0;
    int select = -1, from = -1, order = -1, plain = 0;
    char limit[64];
    (void)typeDb; /* the database here is MariaDB, whatever the type the caller names */

    if (sql == NULL || out == NULL || pageSize <= 0)
        return 0;
    if (pageNum <= 0)
        pageNum = 1;
    while (sql[len])
        len++;

    /* The outermost SELECT, its FROM and its last ORDER BY, outside brackets and quotes. */
    for (int i = 0; i < len; i++) {
        wchar16 c = sql[i];
        if (quoted) {
            if (c == '\'')
                quoted = 0;
            continue;
        }
        if (c == '\'')
            quoted = 1;
        else if (c == '(')
            depth++;
        else if (c == ')')
            depth--;
        else if (depth == 0) {
            if (select < 0 && keyword_at(sql, len, i, "SELECT")) {
                select = i;
                int j = i + 6;
                while (j < len && sql[j] < 128 && isspace(sql[j]))
                    j++;
                if (keyword_at(sql, len, j, "DISTINCT"))
                    plain = 1;
            } else if (select >= 0 && from < 0 && keyword_at(sql, len, i, "FROM"))
                from = i;
            else if (keyword_at(sql, len, i, "UNION"))
                plain = 1;
            else if (from >= 0 && keyword_at(sql, len, i, "ORDER BY"))
                order = i;
        }
    }
    if (select < 0 || from < 0)
        return 0;

    int pos = 0;
    int ok = 1;
    if (plain) {
        ok = append(out, &pos, outLen, sql, len);
    } else {
        ok = append(out, &pos, outLen, sql, from) && append_ascii(out, &pos, outLen, ", ROW_NUMBER() OVER (");
        if (ok && order >= 0) {
            int end = len;
            while (end > order && sql[end - 1] < 128 && isspace(sql[end - 1]))
                end--;
            ok = append(out, &pos, outLen, sql + order, end - order);
        }
        ok = ok && append_ascii(out, &pos, outLen, ") AS SQLROWNUM ") && append(out, &pos, outLen, sql + from, len - from);
    }
    snprintf(limit, sizeof limit, " LIMIT %d OFFSET %ld", pageSize, (long)(pageNum - 1) * pageSize);
    ok = ok && append_ascii(out, &pos, outLen, limit);
    if (!ok)
        return 0;
    out[pos] = 0;
    return 1;
}
