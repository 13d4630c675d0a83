/*
 * Stand-in for the converters HTRI2BJAC.dll and TASC2TEAMS.dll (declared in src/modCommon.vb),
 * built once for each with CONVERTER set to its entry name. The real converters' source formats
 * are not available, so this hands the input on unchanged: it copies the file named by the first
 * argument to the temp file named by the second and returns 0, the success value the callers
 * (ATVService.HtriTascImport.vb, LoadAppFromHTRIFile and LoadAppFromTASCFile) expect; nonzero if the copy
 * fails. Both strings arrive as VBByRefStr (char* buffers); prog is ignored.
 */
#include <stdio.h>
#include <string.h>

/* VBByRefStr arguments arrive as char* buffers; strip trailing blanks/padding a caller may
 * have left in a fixed-length VB string, and turn the Windows separators the caller writes
 * (e.g. the temp folder's "BJACTEMP\") into '/'. */
static void standin_trim(char *out, size_t outsz, const char *in)
{
    size_t i, n = strlen(in);
    while (n > 0 && (in[n - 1] == ' ' || in[n - 1] == '\t' || in[n - 1] == '\r' || in[n - 1] == '\n'))
        n--;
    if (n >= outsz)
        n = outsz - 1;
    memcpy(out, in, n);
    out[n] = '\0';
    for (i = 0; i < n; i++)
        if (out[i] == '\\')
            out[i] = '/';
}

static int standin_copy_file(const char *src_arg, const char *dst_arg)
{
    char src[4096], dst[4096], buf[65536];
    FILE *in, *out;
    size_t got;
    int rc = 0;

    if (src_arg == NULL || dst_arg == NULL)
        return 1;
    standin_trim(src, sizeof src, src_arg);
    standin_trim(dst, sizeof dst, dst_arg);
    if (src[0] == '\0' || dst[0] == '\0')
        return 1;
    in = fopen(src, "rb");
    if (in == NULL)
        return 2;
    out = fopen(dst, "wb");
    if (out == NULL) {
        fclose(in);
        return 3;
    }
    while ((got = fread(buf, 1, sizeof buf, in)) > 0) {
        if (fwrite(buf, 1, got, out) != got) {
            rc = 4;
            break;
        }
    }
    if (ferror(in))
        rc = 4;
    fclose(in);
    if (fclose(out) != 0)
        rc = 4;
    if (rc != 0)
        remove(dst);
    return rc;
}

int CONVERTER(char *sourceName, char *tempFile, int prog)
{
    (void)prog;
    return standin_copy_file(sourceName, tempFile);
}
