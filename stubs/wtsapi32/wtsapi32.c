/* Stand-in for Windows' session API (wtsapi32.dll), which Linux doesn't have: only the functions
 * LogonManagerTools declares and calls. The sessions are read from a plain text file, one session a
 * line "id,domain,user", named by WTSAPI32_SESSIONS (else /tmp/wtsapi32-sessions.txt); no file, no
 * sessions. WTSLogoffSession ends a session by taking its line out of the file.
 * Mono loads it as libwtsapi32.so and libWtsapi32.so; strings are UTF-8. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int BOOL;
typedef struct { int SessionId; char *pWinStationName; int State; } WTS_SESSION_INFO;

enum { WTSUserName = 5, WTSDomainName = 7 };
#define MAX_SESSIONS 256

typedef struct { int id; char domain[128]; char user[128]; } session;

static const char *sessions_file(void)
{
    const char *name = getenv("WTSAPI32_SESSIONS");
    return name && *name ? name : "/tmp/wtsapi32-sessions.txt";
}

/* parses one line "id,domain,user"; 0 when it holds no session */
static int parse(const char *line, session *s)
{
    char *end, *comma;
    memset(s, 0, sizeof *s);
    s->id = (int)strtol(line, &end, 10);
    if (end == line || *end != ',' || !(comma = strchr(end + 1, ',')))
        return 0;
    snprintf(s->domain, sizeof s->domain, "%.*s", (int)(comma - end - 1), end + 1);
    snprintf(s->user, sizeof s->user, "%.*s", (int)strcspn(comma + 1, "\r\n"), comma + 1);
    return 1;
}

static int read_sessions(session *list)
{
    char line[512];
    int n = 0;
    FILE *f = fopen(sessions_file(), "r");
    if (!f)
        return 0;
    while (n < MAX_SESSIONS && fgets(line, sizeof line, f))
        if (parse(line, &list[n]))
            n++;
    fclose(f);
    return n;
}

BOOL WTSEnumerateSessions(void *server, int reserved, int version, WTS_SESSION_INFO **info, int *count)
{
    static char station[] = "Console";
    session list[MAX_SESSIONS];
    int i, n = read_sessions(list);
    *info = calloc(n ? n : 1, sizeof **info);
    if (!*info)
        return 0;
    for (i = 0; i < n; i++) {
        (*info)[i].SessionId = list[i].id;
        (*info)[i].pWinStationName = station;
    }
    *count = n;
    return 1;
}

BOOL WTSQuerySessionInformation(void *server, int id, int info_class, char **buffer, int *bytes)
{
    session list[MAX_SESSIONS];
    int i, n = read_sessions(list);
    if (info_class != WTSUserName && info_class != WTSDomainName)
        return 0;
    for (i = 0; i < n; i++)
        if (list[i].id == id) {
            *buffer = strdup(info_class == WTSUserName ? list[i].user : list[i].domain);
            *bytes = (int)strlen(*buffer) + 1;
            return 1;
        }
    return 0;
}

void WTSFreeMemory(void *memory)
{
    free(memory);
}

BOOL WTSLogoffSession(void *server, int id, BOOL wait)
{
    char line[512], lines[MAX_SESSIONS][512];
    session s;
    int n = 0, found = 0, i;
    FILE *f = fopen(sessions_file(), "r");
    if (!f)
        return 0;
    while (n < MAX_SESSIONS && fgets(line, sizeof line, f)) {
        if (parse(line, &s) && s.id == id)
            found = 1;
        else
            strcpy(lines[n++], line);
    }
    fclose(f);
    if (!found || !(f = fopen(sessions_file(), "w")))
        return 0;
    for (i = 0; i < n; i++)
        fputs(lines[i], f);
    fclose(f);
    return 1;
}
