<?php
// Distinct values of one field for the zoom-to selects: zoomobj.php?variables=table;field[;clear text]
require dirname(__FILE__) . '/../connection_data.php';
$v = explode(';', isset($_GET['variables']) ? $_GET['variables'] : '');
$name = '/^\w+(\.\w+)?$/';
if (count($v) < 2 || !preg_match($name, $v[0]) || !preg_match($name, $v[1])) {
    http_response_code(400);
    exit;
}
$items = array();
if (isset($v[2]) && $v[2] !== '') $items[] = array('name' => $v[2], 'value' => 'MVClearSelection');
foreach ($conn->query("SELECT DISTINCT $v[1] FROM $v[0] ORDER BY $v[1]", PDO::FETCH_NUM) as $row) {
    if (trim((string)$row[0]) !== '') $items[] = array('name' => trim((string)$row[0]));
}
header('Content-Type: application/json');
echo json_encode(array('identifier' => 'name', 'items' => $items));
