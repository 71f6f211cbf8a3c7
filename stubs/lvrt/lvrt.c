/*
 * Stand-in for the few exports of LabVIEW's run-time engine (lvrt) that the .NET side calls;
 * LabVIEW itself cannot be had here. Handles come from malloc (a handle is a pointer to a pointer
 * to the block), and a path is a small record holding its text.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef void **UHandle;
typedef struct { int32_t isPath; int32_t len; char text[]; } PathRec;

UHandle DSNewHandle(size_t size)
{
    UHandle h = malloc(sizeof(void *));
    if (h) {
        *h = calloc(1, size ? size : 1);
    }
    return h;
}

int32_t DSSetHandleSize(UHandle h, size_t size)
{
    void *block = realloc(*h, size ? size : 1);
    if (!block) {
        return 2; /* mFullErr */
    }
    *h = block;
    return 0;
}

int32_t DSDisposeHandle(UHandle h)
{
    if (h) {
        free(*h);
        free(h);
    }
    return 0;
}

static PathRec *NewPath(int32_t isPath, const char *text, int32_t len)
{
    PathRec *p = malloc(sizeof(PathRec) + len + 1);
    p->isPath = isPath;
    p->len = len;
    memcpy(p->text, text, len);
    p->text[len] = 0;
    return p;
}

int32_t FDisposePath(PathRec *p)
{
    free(p);
    return 0;
}

int32_t FTextToPath(const char *text, int32_t tlen, PathRec **p)
{
    FDisposePath(*p);
    *p = NewPath(1, text, tlen);
    return 0;
}

int32_t FNotAPath(PathRec **p)
{
    FDisposePath(*p);
    *p = NewPath(0, "", 0);
    return 0;
}

int32_t FIsAPath(PathRec *p)
{
    return p != NULL && p->isPath;
}

/* A handle whose block is the path's text as a C string. */
char **PathToCString(PathRec *p)
{
    char **h = (char **)DSNewHandle(p->len + 1);
    memcpy(*h, p->text, p->len + 1);
    return h;
}

int32_t ReleaseEntryPointForCallback(void *vepp)
{
    (void)vepp;
    return 0;
}
