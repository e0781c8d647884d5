/* Stand-in for NSTFEED.DLL, the trading platform's native feed library. It keeps the window
   handle and the row each symbol is filling, and prints one line per event to standard output,
   fields split by '|'. NstHost reads the handle back through GetDataFeedhwnd. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

#define MAX_SYMBOLS 64
#define MAX_COLUMNS 3

typedef struct {
    char symbol[64];
    float decimals;
    double values[MAX_COLUMNS + 1];
} FeedRow;

static FeedRow rows[MAX_SYMBOLS];
static int row_count;
static int64_t window_handle;
static pthread_mutex_t feed_lock = PTHREAD_MUTEX_INITIALIZER;

/* An OLE date counts days from 1899-12-30; 25569 of them fall before 1970-01-01. */
static void format_ole_date(double ole, char *text, size_t size)
{
    time_t seconds = (time_t)((ole - 25569.0) * 86400.0 + (ole >= 25569.0 ? 0.5 : -0.5));
    struct tm parts;
    gmtime_r(&seconds, &parts);
    strftime(text, size, "%Y-%m-%d %H:%M:%S", &parts);
}

static FeedRow *find_row(const char *symbol, float decimals)
{
    for (int i = 0; i < row_count; i++)
        if (rows[i].decimals == decimals && strcmp(rows[i].symbol, symbol) == 0)
            return &rows[i];
    if (row_count == MAX_SYMBOLS)
        return NULL;
    FeedRow *row = &rows[row_count++];
    snprintf(row->symbol, sizeof row->symbol, "%s", symbol);
    row->decimals = decimals;
    memset(row->values, 0, sizeof row->values);
    return row;
}

int NSTSETUPDATA(const char *symbol, const char *description, float decimals, int row_total, const char *source, double date)
{
    char text[32];
    format_ole_date(date, text, sizeof text);
    pthread_mutex_lock(&feed_lock);
    find_row(symbol, decimals);
    printf("SETUP|%s|%g|%d|%s|%s|%s\n", symbol, decimals, row_total, source, description, text);
    fflush(stdout);
    pthread_mutex_unlock(&feed_lock);
    return 0;
}

int NSTSETLABEL(const char *symbol, float decimals, int column, const char *label)
{
    pthread_mutex_lock(&feed_lock);
    printf("LABEL|%s|%g|%d|%s\n", symbol, decimals, column, label);
    fflush(stdout);
    pthread_mutex_unlock(&feed_lock);
    return 0;
}

int NSTSETVALUE(const char *symbol, float decimals, int column, double value)
{
    int result = -1;
    pthread_mutex_lock(&feed_lock);
    FeedRow *row = find_row(symbol, decimals);
    if (row != NULL && column >= 1 && column <= MAX_COLUMNS) {
        row->values[column] = value;
        result = 0;
    }
    pthread_mutex_unlock(&feed_lock);
    return result;
}

int NSTCOMMITROW(const char *symbol, float decimals)
{
    char text[32];
    pthread_mutex_lock(&feed_lock);
    FeedRow *row = find_row(symbol, decimals);
    if (row != NULL) {
        format_ole_date(row->values[1], text, sizeof text);
        printf("ROW|%s|%g|%s|%.10g|%.10g\n", symbol, decimals, text, row->values[2], row->values[3]);
        fflush(stdout);
        memset(row->values, 0, sizeof row->values);
    }
    pthread_mutex_unlock(&feed_lock);
    return row != NULL ? 0 : -1;
}

void SetDataFeedhwnd(int64_t handle)
{
    pthread_mutex_lock(&feed_lock);
    window_handle = handle;
    printf("WINDOW|%lld\n", (long long)handle);
    fflush(stdout);
    pthread_mutex_unlock(&feed_lock);
}

void UpdatePercent(int64_t percent)
{
    pthread_mutex_lock(&feed_lock);
    printf("PERCENT|%lld\n", (long long)percent);
    fflush(stdout);
    pthread_mutex_unlock(&feed_lock);
}

int64_t GetDataFeedhwnd(void)
{
    pthread_mutex_lock(&feed_lock);
    int64_t handle = window_handle;
    pthread_mutex_unlock(&feed_lock);
    return handle;
}
