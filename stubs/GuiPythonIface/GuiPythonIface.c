/*
 * Stand-in for the frequency planner library GuiPythonIface (an embedded interpreter running the
 * wizard's planning model), which cannot be had here. It plans nothing: it keeps the values that
 * statements set and hands them back, so the wizard's code (001 CWrapperModule.vb, base_pywiz.vb)
 * can run. Exports pyInitInterpreter, pyDeInitInterpreter, pyExecStr and pyGetValue (cdecl,
 * UTF-16 strings as .NET marshals CharSet.Unicode).
 * A statement is "name = expr"; the wizard sends "_result = str(expr)". An expr is a quoted
 * text, a call "obj.Method(arg)" or "Reset('product')", or a plain literal. A call with an
 * argument stores the argument's value under "obj.Method" and answers it; a call without one
 * answers the stored value ("0" if none), except IsDirty() -> "True", ErrState() -> "0",
 * ErrStr() -> "", and eqConverterX.Precision() -> the value last given to eqConverterX.Input().
 * Reset(...) forgets every value. A call on an empty object path (".Method()") fails as a
 * syntax error, with the text written to the error buffer. pyGetValue answers any stored name.
 * Built with gcc into libGuiPythonIface.so, which .NET loads on Linux for "GuiPythonIface".
 */
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))
#define MAXLEN 512
#define MAXVARS 4096

typedef uint16_t wch;
static char names[MAXVARS][160], values[MAXVARS][MAXLEN];
static int count;

static void to_ascii(const wch *s, char *out, int cap)
{
    int n = 0;
    for (; s && *s && n < cap - 1; s++) out[n++] = (char)(*s < 128 ? *s : '?');
    out[n] = 0;
}

static void to_wide(const char *s, wch *out)
{
    int n = 0;
    for (; *s && n < MAXLEN - 1; s++) out[n++] = (wch)(unsigned char)*s;
    out[n] = 0;
}

static int find(const char *name)
{
    for (int i = 0; i < count; i++)
        if (!strcmp(names[i], name)) return i;
    return -1;
}

static void set(const char *name, const char *value)
{
    int i = find(name);
    if (i < 0 && count < MAXVARS) { i = count++; strncpy(names[i], name, sizeof names[i] - 1); }
    if (i >= 0) strncpy(values[i], value, MAXLEN - 1);
}

static const char *get(const char *name, const char *dflt)
{
    int i = find(name);
    return i < 0 ? dflt : values[i];
}

static char *trim(char *s)
{
    while (*s == ' ') s++;
    for (char *e = s + strlen(s); e > s && e[-1] == ' '; ) *--e = 0;
    return s;
}

/* Evaluates expr (modified in place) into out; returns 0, or -1 with the error text in out. */
static int eval(char *expr, char *out)
{
    char *e = trim(expr), *open = strchr(e, '('), *close = strrchr(e, ')');
    size_t n = strlen(e);
    if (n >= 2 && (e[0] == '\'' || e[0] == '"') && e[n - 1] == e[0]) {
        e[n - 1] = 0;
        strcpy(out, e + 1);
        return 0;
    }
    if (!open) { strcpy(out, get(e, e)); return 0; }
    if (!close || close < open) { strcpy(out, "SyntaxError: unexpected EOF while parsing"); return -1; }
    *open = 0; *close = 0;
    char *name = trim(e), *arg = trim(open + 1), *dot = strrchr(name, '.');
    const char *method = dot ? dot + 1 : name;
    if (name[0] == '.' || name[0] == 0) { strcpy(out, "SyntaxError: invalid syntax"); return -1; }
    if (!strcmp(name, "Reset")) { count = 0; strcpy(out, "None"); return 0; }
    if (*arg) {
        char val[MAXLEN];
        if (eval(arg, val) < 0) { strcpy(out, val); return -1; }
        set(name, val);
        strcpy(out, val);
    } else if (!strcmp(method, "IsDirty")) strcpy(out, "True");
    else if (!strcmp(method, "ErrState")) strcpy(out, "0");
    else if (!strcmp(method, "ErrStr")) strcpy(out, "");
    else if (!strcmp(method, "Precision") && dot) {
        char input[160];
        snprintf(input, sizeof input, "%.*s.Input", (int)(dot - name), name);
        strcpy(out, get(input, "0"));
    } else strcpy(out, get(name, "0"));
    return 0;
}

EXPORT int pyInitInterpreter(void) { count = 0; return 0; }

EXPORT int pyDeInitInterpreter(void) { count = 0; return 0; }

EXPORT int pyExecStr(const wch *stmt, wch *err)
{
    char text[MAXLEN], out[MAXLEN], *eq;
    to_ascii(stmt, text, sizeof text);
    err[0] = 0;
    eq = strchr(text, '=');
    if (!eq) { to_wide("SyntaxError: invalid syntax", err); return -1; }
    *eq = 0;
    char *expr = trim(eq + 1);
    size_t n = strlen(expr);
    if (!strncmp(expr, "str(", 4) && n > 4 && expr[n - 1] == ')') { expr[n - 1] = 0; expr += 4; }
    if (eval(expr, out) < 0) { to_wide(out, err); return -1; }
    set(trim(text), out);
    return 0;
}

EXPORT int pyGetValue(const wch *name, wch *value)
{
    char key[160];
    to_ascii(name, key, sizeof key);
    to_wide(get(key, ""), value);
    return 0;
}
