/* Stand-in for TaltetraSAS.dll, the product's native library that blocks and allows the Ctrl-Alt-Del (secure
   attention) sequence on a Windows desktop. There is no such sequence here: the stand-in keeps the blocked state
   and writes every change as a line ("disabled" / "enabled") to the file named by the environment variable
   TALTETRA_SAS_STATE, where the host can see it. */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>

static pthread_mutex_t state_lock = PTHREAD_MUTEX_INITIALIZER;
static int cad_disabled;

static int set_cad_disabled(int disabled)
{
    pthread_mutex_lock(&state_lock);
    cad_disabled = disabled;
    const char *path = getenv("TALTETRA_SAS_STATE");
    if (path != NULL && *path != '\0')
    {
        FILE *file = fopen(path, "a");
        if (file != NULL)
        {
            fputs(cad_disabled ? "disabled\n" : "enabled\n", file);
            fclose(file);
        }
    }
    pthread_mutex_unlock(&state_lock);
    return 0;
}

int DisableCAD(int code) { (void)code; return set_cad_disabled(1); }

int EnableCAD(int code) { (void)code; return set_cad_disabled(0); }
