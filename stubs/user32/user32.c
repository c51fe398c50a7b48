/*
 * Stand-in di user32.dll per Mono fuori da Windows (solo build non-Windows).
 * Program.vb chiama RegisterWindowMessage e PostMessage nel suo inizializzatore:
 * - RegisterWindowMessage: stesso numero per lo stesso nome in ogni processo,
 *   nell'intervallo 0xC000-0xFFFF come su Windows (hash del nome);
 * - PostMessage: qui non c'e' una finestra di un altro processo da raggiungere,
 *   restituisce 0 (FALSE).
 */
#include <stdint.h>

unsigned int RegisterWindowMessage(const char *nome)
{
    uint32_t h = 2166136261u; /* FNV-1a */
    if (nome == 0) return 0;
    for (; *nome; nome++) {
        h ^= (unsigned char)*nome;
        h *= 16777619u;
    }
    return 0xC000u + (h % 0x4000u);
}

int PostMessage(void *hwnd, unsigned int msg, void *wparam, void *lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 0;
}
