/*
 * Stand-in for the console joiner TsConnector.exe, a Windows program that can't be had here.
 * TsConnectorGUI.exe (Form1.Button5_Click) starts it as
 *     TsConnector.exe "in1.ts" "in2.ts" ... "out.ts"
 * and reads its output one character at a time. For each input N it prints, in UTF-8:
 *     処理開始 N, 開始時刻 HH:mm:ss, PAT,PMT,GOP,PCR 検索中 P% (progress, CR alone),
 *     PCR,PTS,DTS 接続中 P% (progress), 接続完了, 終了時刻 HH:mm:ss
 * The work is real: the output receives the whole 188-byte TS packets of each input in order,
 * from the first offset where 0x47 sync bytes repeat every 188 bytes; a trailing partial packet
 * is left out. PCR/PTS/DTS are not rewritten. An error is one line on stderr, then exit code 1.
 * "\" in a path is taken as "/".
 */
#include <stdarg.h>
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

#define PKT 188
#define CHECK 5 /* sync bytes that must repeat before the start is taken */

static unsigned char buf[1 << 16];

static void say(const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    vprintf(fmt, ap);
    va_end(ap);
    fflush(stdout);
}

static int fail(const char *what, const char *path)
{
    fprintf(stderr, "%s: %s\r\n", what, path);
    fflush(stderr);
    return 1;
}

static void clock_line(const char *label)
{
    char t[16];
    time_t now = time(NULL);
    strftime(t, sizeof t, "%H:%M:%S", localtime(&now));
    say("%s %s\r\n", label, t);
}

static void progress(const char *label, long long done, long long total, int *last)
{
    int p = total > 0 ? (int)(done * 100 / total) : 0;
    if (p > 100)
        p = 100;
    if (p != *last) {
        say("%s %d%%\r", label, p);
        *last = p;
    }
}

static int synced(const unsigned char *p, size_t len)
{
    size_t k;
    for (k = 0; k < CHECK && k * PKT < len; k++)
        if (p[k * PKT] != 0x47)
            return 0;
    return 1;
}

/* Appends the whole packets of in to out; returns 0, or 1 when in holds no TS packet. */
static int join(FILE *in, long long size, FILE *out)
{
    const char *search = "PAT,PMT,GOP,PCR 検索中", *copy = "PCR,PTS,DTS 接続中";
    size_t n = 0, i = 0, got;
    long long base = 0, start, copied = 0;
    int eof = 0, last = -1, found = 0;

    progress(search, 0, size, &last);
    while (!found) {
        got = fread(buf + n, 1, sizeof buf - n, in);
        n += got;
        eof = got == 0 || feof(in);
        for (i = 0; i + PKT <= n; i++) {
            if (!eof && n - i < CHECK * PKT)
                break;
            if (synced(buf + i, n - i)) {
                found = 1;
                break;
            }
        }
        if (!found && eof)
            return 1;
        memmove(buf, buf + i, n - i);
        base += i;
        n -= i;
        progress(search, base, size, &last);
    }
    progress(search, size, size, &last);
    say("\n");

    start = base;
    last = -1;
    progress(copy, 0, size - start, &last);
    for (;;) {
        size_t whole = n / PKT * PKT;
        if (fwrite(buf, 1, whole, out) != whole)
            return 2;
        copied += whole;
        memmove(buf, buf + whole, n - whole);
        n -= whole;
        progress(copy, copied, size - start, &last);
        if (eof)
            break;
        got = fread(buf + n, 1, sizeof buf - n, in);
        n += got;
        eof = got == 0 || feof(in);
    }
    progress(copy, 1, 1, &last);
    say("\n");
    return 0;
}

int main(int argc, char **argv)
{
    FILE *out = NULL;
    int a;
    char *c;

    if (argc < 3)
        return fail("使い方", "TsConnector.exe 入力1.ts [入力2.ts ...] 出力.ts");
    for (a = 1; a < argc; a++)
        for (c = argv[a]; *c; c++)
            if (*c == '\\')
                *c = '/';
    for (a = 1; a < argc - 1; a++) {
        struct stat st;
        FILE *in;
        int r;

        say("処理開始 %d\r\n", a);
        clock_line("開始時刻");
        if (!out && !(out = fopen(argv[argc - 1], "wb")))
            return fail("出力ファイルに書き込めません", argv[argc - 1]);
        if (!(in = fopen(argv[a], "rb")))
            return fail("入力ファイルを開けません", argv[a]);
        r = join(in, fstat(fileno(in), &st) == 0 ? (long long)st.st_size : 0, out);
        fclose(in);
        if (r == 1)
            return fail("TSパケットがありません", argv[a]);
        if (r == 2 || fflush(out) != 0)
            return fail("出力ファイルに書き込めません", argv[argc - 1]);
        say("接続完了\r\n");
        clock_line("終了時刻");
    }
    return fclose(out) == 0 ? 0 : fail("出力ファイルに書き込めません", argv[argc - 1]);
}
