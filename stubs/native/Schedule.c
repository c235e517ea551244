/* Stands in for Schedule.dll, the maker's wrapper over the Windows Task Scheduler, which does not exist here.
   Each task is a small text file "<name>.task" in the folder named by SCHEDULE_TASKS (else
   ~/.local/share/Schedule): its program (Application=), parameters (Parameters=), schedule flags (Flags=),
   account (User=; the password is not kept) and one Trigger= line per trigger. Results follow the callers:
   0 is success, 1 a failure; TaskStatus gives 0 for no task, 2 (ready) or 8 (no valid triggers). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

static void task_path(const char *name, char *out, size_t size)
{
    const char *dir = getenv("SCHEDULE_TASKS");
    char home[1024];
    if (dir == NULL || *dir == '\0') {
        const char *h = getenv("HOME");
        snprintf(home, sizeof home, "%s/.local/share/Schedule", h ? h : "/tmp");
        dir = home;
        char parent[1024];
        snprintf(parent, sizeof parent, "%s/.local", h ? h : "/tmp"); mkdir(parent, 0755);
        snprintf(parent, sizeof parent, "%s/.local/share", h ? h : "/tmp"); mkdir(parent, 0755);
    }
    mkdir(dir, 0755);
    snprintf(out, size, "%s/%s.task", dir, name ? name : "");
}

static int exists(const char *name)
{
    char path[2048];
    struct stat st;
    task_path(name, path, sizeof path);
    return stat(path, &st) == 0;
}

/* Rewrites the task's file: drops the lines that start with key when replace is set, then appends
   "key value" when value is given. */
static int set_line(const char *name, const char *key, const char *value, int replace)
{
    char path[2048], tmp[2100], line[4096];
    task_path(name, path, sizeof path);
    FILE *in = fopen(path, "r");
    if (in == NULL) return 1;
    snprintf(tmp, sizeof tmp, "%s.new", path);
    FILE *out = fopen(tmp, "w");
    if (out == NULL) { fclose(in); return 1; }
    size_t klen = strlen(key);
    while (fgets(line, sizeof line, in) != NULL) {
        if (replace && strncmp(line, key, klen) == 0) continue;
        fputs(line, out);
    }
    if (value != NULL) fprintf(out, "%s%s\n", key, value);
    fclose(in);
    fclose(out);
    return rename(tmp, path) == 0 ? 0 : 1;
}

int CreateTask(const char *name)
{
    char path[2048];
    task_path(name, path, sizeof path);
    FILE *f = fopen(path, "a");
    if (f == NULL) return 1;
    fclose(f);
    return 0;
}

int DeleteTask(const char *name)
{
    char path[2048];
    task_path(name, path, sizeof path);
    return remove(path) == 0 ? 0 : 1;
}

int TaskStatus(const char *name)
{
    char path[2048], line[4096];
    if (!exists(name)) return 0;
    task_path(name, path, sizeof path);
    FILE *f = fopen(path, "r");
    if (f == NULL) return 1;
    int triggers = 0;
    while (fgets(line, sizeof line, f) != NULL)
        if (strncmp(line, "Trigger=", 8) == 0) triggers++;
    fclose(f);
    return triggers > 0 ? 2 : 8;
}

int ApplicationName(const char *name, const char *program) { return set_line(name, "Application=", program, 1); }
int ApplicationParameter(const char *name, const char *parameters) { return set_line(name, "Parameters=", parameters, 1); }
int SetScheduleFlags(const char *name, const char *flags) { return set_line(name, "Flags=", flags, 1); }
int DeleteTrigger(const char *name) { return exists(name) ? set_line(name, "Trigger=", NULL, 1) : 1; }

int ChangeUser(const char *name, const char *user, const char *password, int type)
{
    (void)password;
    char value[1024];
    snprintf(value, sizeof value, "%s (type %d)", user ? user : "", type);
    return set_line(name, "User=", value, 1);
}

/* freq: 0 daily, 1 weekly, 2 monthly, 3 once; days: seven 0/1 flags from Sunday; weeks: 0/1 flags for the
   first to fifth week of the month. */
int CreateTrigger(const char *name, int hour, int minute, const char *freq, const char *days, const char *weeks,
                  int year, int month, int date)
{
    char value[1024];
    if (!exists(name)) return 1;
    snprintf(value, sizeof value, "%02d:%02d freq=%s days=%s weeks=%s start=%04d-%02d-%02d",
             hour, minute, freq ? freq : "", days ? days : "", weeks ? weeks : "", year, month, date);
    return set_line(name, "Trigger=", value, 0);
}
