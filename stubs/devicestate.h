/* The device state file of the stand-ins: "Name=value" lines, named by the environment variable DEVICE_STATE. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* The whole-number value of name, or def where the file or the name is missing. */
static int device_state_read(const char *name, int def)
{
    const char *path = getenv("DEVICE_STATE");
    FILE *f = path ? fopen(path, "r") : NULL;
    char line[512];
    size_t n = strlen(name);
    if (!f) return def;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, name, n) == 0 && line[n] == '=') {
            def = strncmp(line + n + 1, "True", 4) == 0 ? 1 : atoi(line + n + 1);
            break;
        }
    fclose(f);
    return def;
}

/* Sets name to value in the file, keeping its other lines; 0 where there is no file to write. */
static int device_state_write(const char *name, int value)
{
    const char *path = getenv("DEVICE_STATE");
    char *text = NULL, line[512];
    size_t size = 0, n = strlen(name);
    FILE *f, *out;
    if (!path) return 0;
    out = open_memstream(&text, &size);
    if ((f = fopen(path, "r"))) {
        while (fgets(line, sizeof line, f))
            if (!(strncmp(line, name, n) == 0 && line[n] == '=')) fputs(line, out);
        fclose(f);
    }
    fprintf(out, "%s=%d\n", name, value);
    fclose(out);
    if (!(f = fopen(path, "w"))) { free(text); return 0; }
    fputs(text, f);
    fclose(f);
    free(text);
    return 1;
}
