<?php
// Stand-in for the store server's storeapp_state.php that ApkChecker's UpdateState posts to:
// keeps one record per user and app in storeapp_state.json beside it and answers with that record.
$body = json_decode(file_get_contents('php://input'), true);
foreach (['userid', 'appid', 'subcom'] as $field) {
    if (!isset($body[$field]) || $body[$field] === '') {
        http_response_code(400);
        exit(json_encode(['error' => "missing $field"]));
    }
}
$file = __DIR__ . '/storeapp_state.json';
$records = is_file($file) ? json_decode(file_get_contents($file), true) : [];
$key = $body['userid'] . '/' . $body['appid'];
$record = array_merge($records[$key] ?? [], $body, ['state' => $body['subcom']]);
unset($record['subcom']);
$records[$key] = $record;
file_put_contents($file, json_encode($records, JSON_PRETTY_PRINT));
header('Content-Type: application/json');
echo json_encode($record);
