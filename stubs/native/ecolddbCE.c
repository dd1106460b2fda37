/* ecolddbCE: stands in for ecolddbCE.dll, the vehicle database engine the app (uDbase.vb) asks for the
 * database records of a TecDoc key: LoadEcoldDb, FindTecDoc, CloseEcoldDb.
 * LoadEcoldDb(database, language) checks that the database opens and loads its TecDoc index, a text file
 * beside it named like it with ".txt" for ".db" (dbecold_tec.db -> dbecold_tec.txt, written with the
 * sample database by 003_AC788app/mkdb.py): one line per key, "key;record", a record being '@'
 * levels ending with the charge. It returns 0 (ECOLDDB_OK), 1 when the database does not open, 2 when
 * the index cannot be read, 3 out of memory. The texts have no language here: the language is not used.
 * FindTecDoc(key, descriptions, size) puts the records of the key into descriptions between '#'s
 * ("#rec#rec#", those that fit in size - 1 bytes; what the caller's buffer holds after it is no record),
 * and returns the index line of the first one, or -1 (descriptions untouched) when the key is not there
 * or nothing is loaded. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char **lines;
static int nlines;

void CloseEcoldDb(void)
{
    for (int i = 0; i < nlines; i++) free(lines[i]);
    free(lines);
    lines = NULL;
    nlines = 0;
}

int LoadEcoldDb(const char *file, int language)
{
    char path[4096], b[1024];
    size_t n = file ? strlen(file) : 0;
    FILE *f;
    (void)language;
    CloseEcoldDb();
    if (!n || n + 5 > sizeof path || !(f = fopen(file, "rb"))) return 1;
    fclose(f);
    memcpy(path, file, n + 1);
    if (n > 3 && !strcasecmp(path + n - 3, ".db")) n -= 3;
    strcpy(path + n, ".txt");
    if (!(f = fopen(path, "r"))) return 2;
    while (fgets(b, sizeof b, f)) {
        char **l = realloc(lines, (nlines + 1) * sizeof *lines);
        b[strcspn(b, "\r\n")] = 0;
        if (!l || !(l[nlines] = strdup(b))) { lines = l ? l : lines; fclose(f); CloseEcoldDb(); return 3; }
        lines = l;
        nlines++;
    }
    fclose(f);
    return 0;
}

int FindTecDoc(const char *key, char *out, int size)
{
    int first = -1;
    size_t used = 1, k = key ? strlen(key) : 0;
    if (!k || !out || size < 2) return -1;
    for (int i = 0; i < nlines; i++) {
        const char *rec;
        size_t m;
        if (strncmp(lines[i], key, k) || lines[i][k] != ';') continue;
        rec = lines[i] + k + 1;
        m = strlen(rec) + 1;
        if (first < 0) first = i;
        if (used + m > (size_t)size - 1) continue;
        memcpy(out + used, rec, m - 1);
        out[used + m - 1] = '#';
        used += m;
    }
    if (first >= 0) { out[0] = '#'; out[used] = 0; }
    return first;
}
